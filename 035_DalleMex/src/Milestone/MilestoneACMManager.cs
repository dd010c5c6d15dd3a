/*
 * Polls an access-control database on timers and pushes pipe-delimited, NUL-terminated text
 * records to every identified TCP client, and turns client commands into driver command files.
 * StartACMListener loads driver types and personnel, reads saved state from the INI file, and
 * starts four one-shot timers; each callback re-arms its own timer in finally while
 * _listenerActive is true. Received data is split on NUL: an RC600 message moves its socket from
 * the unidentified dictionary to the identified one under the sent id, and any other message goes
 * to PriorityCommandQueue, which CommandWatcher drains ahead of SdkCommandQueue. The event and
 * alarm polls send rows whose ID is above LastEventID or LastAlarmID and save the highest ID seen.
 * DbFactory, AccessControlDB, LocalPath, RemotePath and ISLibFunctions must be set before
 * StartACMListener runs.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.Common;
using System.Text;
using IS2000_Library;
using NLog;
using UCommon;
using UCommon.AccessControl;
using UCommon.Miscellaneous;
using System.Data;
using System.Threading;
using System.IO;
using UCommon.UGraphics;
using UCommon.Enum;
using System.Drawing;
using System.Drawing.Imaging;
using System.Text.RegularExpressions;
using System.Linq;

namespace DalleMex.Milestone
{
	// Called Milestone but actually Access Control Module or ACM
	// no driver to speak of, just a listener service
	// also uses the old IS2000_Library instead of the new Z9.AccessControl
	class MilestoneACMManager
	{
		/// <summary>
		/// Driver_Type values matched in GetDriverInfo to choose a ControllerModel; any other
		/// Driver_Type is stored as Unsupported.
		/// </summary>
		private const string DORVEVIA = "12000";
		private const string AZURE = "22000";
		private const string AXIS = "26000";
		private const string HID = "19000";
		private const string ASSA = "28000";

		/// <summary>
		/// Month abbreviation, day, year, then 24-hour time with milliseconds after a colon rather
		/// than a period; every outgoing timestamp and most log timestamps use it.
		/// </summary>
		internal static string ACM_DATE_TIME_STRING = "MMM dd, yyyy HH:mm:ss:fff";
		internal static readonly string MILESTONE_INI_FILE = "milestone.ini";
		/// <summary>
		/// Milliseconds before each timer's first run after StartACMListener.
		/// </summary>
		private static readonly int TIMER_START_DELAY = 5000;
		/// <summary>
		/// Milliseconds between runs for the command watcher and both database polls; each run is
		/// timed from the end of the previous one because the timers are re-armed in finally.
		/// </summary>
		private static readonly int COMMANDWATCHER_HEARTBEAT = 200;
		/// <summary>
		/// Event_ID values that PollDatabaseForEvents treats as credential events; the comparison
		/// upper-cases the row's Event_ID first.
		/// </summary>
		private static readonly string[] ACCESS_EVENT = { "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010", "RO011", "RO012", "RO013", "RO014", "RO015", "RO016", "RO017", "RO018", "RO020", "RO021", "RO022", "RO023", "RO024", "RO025", "RO026", "RO027", "RO028", "RO029", "RO030", "RO031", "RO032", "RO033", "RO034", "RO035", "RO036", "RO037", "RO038", "RO039", "RO040", "RO041", "RO042", "RO043", "RO044", "RO045", "RO046", "RO047", "RO048", "RO070", "RO071", "RO072", "RO073", "RO074", "RO075" };
		/// <summary>
		/// Created eagerly; the constructor is private, so Instance is the only object of this
		/// class.
		/// </summary>
		private static MilestoneACMManager _instance = new MilestoneACMManager();
		/// <summary>
		/// When nonzero and DBType is SqlServer, SetAppRole runs sp_setapprole on every new
		/// connection.
		/// </summary>
		internal static int SqlAppRole { get; set; } = 0;

		private TimerCallback tcb;
		private TimerCallback eventTimerCallback;
		private TimerCallback alarmTimerCallback;
		private TimerCallback tcpServerTimerCallback;
		/// <summary>
		/// All four timers are created with period Infinite, so each fires once and its callback
		/// schedules the next run; a callback can therefore never overlap with itself.
		/// </summary>
		private Timer _pollTimer;
		private Timer _eventPollTimer;
		private Timer _alarmPollTimer;
		private Timer _tcpServerTimer;
		private bool _disposed = false;
		/// <summary>
		/// Read by timer threads; setting it false stops every callback from re-arming its timer.
		/// </summary>
		private volatile bool _listenerActive = false;
		/// <summary>
		/// Matches any non-digit, so Replace with an empty string keeps only digits, e.g. "R2" or
		/// "D2" becomes "2".
		/// </summary>
		private Regex NUMERIC = new Regex("[^0-9]"); //used to strip out non-numeric characters
		/// <summary>
		/// Null until StartACMListener creates it; the LastEventID and LastAlarmID setters write
		/// through it, so they must not be set before then.
		/// </summary>
		private static IniFile _iniFile = null;
		private long _lastEventID;
		private long _lastAlarmID;
		/// <summary>
		/// IDs of personnel already pushed from an access event; cleared whenever any socket
		/// disconnects, so those records are sent again after a reconnect.
		/// </summary>
		private List<string> _sentUserPhotos = new List<string>();
		internal string RemotePath { get; set; }
		internal string LocalPath { get; set; }
		/// <summary>
		/// Every assignment also writes the value to the INI file under section EventID, so a
		/// restart resumes after the last event already sent.
		/// </summary>
		public long LastEventID
		{
			get { return _lastEventID; }
			set
			{
				_lastEventID = value;
				_iniFile.Write("LastEventID", _lastEventID.ToString(), "EventID");
			}
		}
		/// <summary>
		/// Persisted the same way as LastEventID, under key LastAlarmID.
		/// </summary>
		public long LastAlarmID
		{
			get { return _lastAlarmID; }
			set
			{
				_lastAlarmID = value;
				_iniFile.Write("LastAlarmID", _lastAlarmID.ToString(), "EventID");
			}
		}
		/// <summary>
		/// Builds the logger on each access; the name is a fixed prefix plus the runtime type's
		/// full name.
		/// </summary>
		protected ILogger Logger
		{
			get
			{
				return LogManager.GetLogger("DraroNex." + this.GetType().FullName);
			}
		}

		/// <summary>
		/// Messages received from clients; CommandWatcher checks it before SdkCommandQueue on every
		/// step.
		/// </summary>
		private ConcurrentQueue<string> PriorityCommandQueue { get; set; } = new ConcurrentQueue<string>();
		/// <summary>
		/// Commands generated inside this class, such as the idle RC999.
		/// </summary>
		private ConcurrentQueue<string> SdkCommandQueue { get; set; } = new ConcurrentQueue<string>();
		/// <summary>
		/// Identified clients keyed by the id in their RC600 message; SendToACM broadcasts only to
		/// these.
		/// </summary>
		private Dictionary<string, MilestoneSocket> _connectedACMClients = new Dictionary<string, MilestoneSocket>();
		/// <summary>
		/// Accepted sockets that have not sent RC600 yet, keyed by remote address; they get no
		/// broadcasts and are not poked by ConnectedClientWatcher.
		/// </summary>
		private Dictionary<string, MilestoneSocket> _connectedButNotIdentified = new Dictionary<string, MilestoneSocket>();
		/// <summary>
		/// Guards both client dictionaries; the accept, receive, disconnect, send and stop paths
		/// all take it.
		/// </summary>
		private object _connectedACMClientsLock = new object();
		private MilestoneTcpServer _tcpServer = new MilestoneTcpServer();
		/// <summary>
		/// Filled by GetDriverInfo; SetReaderMode uses the indexer, so a command for a driver
		/// missing here throws KeyNotFoundException, which CommandWatcher catches and logs.
		/// </summary>
		private Dictionary<double, ControllerModel> DriverLookup { get; } = new Dictionary<double, ControllerModel>(); //maps driver address to controller model based on driver table lookup
		/// <summary>
		/// Keyed by the Personnel row ID as text; concurrent because timer threads add, update and
		/// remove entries.
		/// </summary>
		private ConcurrentDictionary<string, MilestonePersonnel> PersonnelBuffer { get; } = new ConcurrentDictionary<string, MilestonePersonnel>(); //maps personnel ID to personnel

		internal int ACMServerPort { get; set; } = 5000;
		internal string AccessControlDB { get; set; } = string.Empty;
		internal string DBAppUsername { get; set; } = string.Empty;
		internal string DBAppPassword { get; set; } = string.Empty;
		internal DatabaseType DBType { get; set; } = DatabaseType.Access;
		internal DbProviderFactory DbFactory { get; set; }
		internal LibFunctions ISLibFunctions { get; set; }
		/// <summary>
		/// Updated by every broadcast, even with no clients; CommandWatcher compares it with the
		/// clock to detect ten idle seconds.
		/// </summary>
		private DateTime LastSentData { get; set; } = DateTime.Now;
		/// <summary>
		/// Target photo size; StartACMListener sets both from the INI file and uses 300 when a
		/// value is missing or zero.
		/// </summary>
		private static int PhotoWidth { get; set; }
		private static int PhotoHeight { get; set; }
		private bool PrebufferPersonnelPhotos { get; set; }
		public static MilestoneACMManager Instance
		{
			get { return _instance; }
		}

		#region Instance Methods

		private MilestoneACMManager()
		{
		}
		/// <summary>
		/// Order matters: the two database loads run first, the INI file is opened before
		/// LastEventID and LastAlarmID are assigned because their setters write to it, and the
		/// timers start last.
		/// </summary>
		internal void StartACMListener() // called when the DraroNexManager is started
		{
			Logger.Warn("Starting Milestone ACM Listener thread...");
			// Must run before any command is handled, because SetReaderMode depends on
			// DriverLookup.
			GetDriverInfo();
			// Runs before the INI file is read, so PrebufferPersonnelPhotos still holds false and
			// this load fetches no photos; on a first start no client is identified yet, so its
			// records reach no one.
			GetPersonnelFromDB();
			_iniFile = new IniFile($"{LocalPath}\\Drivers\\{MILESTONE_INI_FILE}");

			var lastEventID = _iniFile.Read("LastEventID", "EventID");
			var lastAlarmID = _iniFile.Read("LastAlarmID", "EventID");
			var prebuffer = _iniFile.Read("PrebufferPersonnel", "Driver");
			var width = _iniFile.Read("PhotoWidth", "Driver");
			var height = _iniFile.Read("PhotoHeight", "Driver");
			long eventID = 0;
			long alarmID = 0;
			int photoWidth = 300;
			int photoHeight = 300;
			Int64.TryParse(lastEventID, out eventID);
			Int64.TryParse(lastAlarmID, out alarmID);
			Int32.TryParse(width, out photoWidth);
			Int32.TryParse(height, out photoHeight);

			PhotoHeight = photoHeight == 0 ? 300 : photoHeight;
			PhotoWidth = photoWidth == 0 ? 300 : photoWidth;
			// True unless the value is exactly FALSE in any letter case; an empty or missing key,
			// or a value such as "no", gives true.
			PrebufferPersonnelPhotos = string.IsNullOrEmpty(prebuffer) || !prebuffer.ToUpper().Equals("FALSE") ? true : false;
			// The setter writes the value back at once, so a missing key is created in the INI
			// file holding 0.
			LastEventID = eventID;
			LastAlarmID = alarmID;
			Logger.Info($"INI File full path : {_iniFile.Path}");

			Logger.Info($"LastEventId from INI Read : {LastEventID}");
			Logger.Info($"LastAlarmId from INI Read : {LastAlarmID}");

			// Only sets the port; the server is first started by ConnectedClientWatcher when its
			// timer fires.
			_tcpServer.ListenPort = ACMServerPort;
			// Instance is this same object, since the class has only the one instance.
			tcb = new TimerCallback(Instance.CommandWatcher);
			eventTimerCallback = new TimerCallback(Instance.PollDatabaseForEvents);
			alarmTimerCallback = new TimerCallback(Instance.PollDatabaseForAlarms);
			tcpServerTimerCallback = new TimerCallback(Instance.ConnectedClientWatcher);
			_listenerActive = true;
			_pollTimer = new Timer(tcb, null, TIMER_START_DELAY, Timeout.Infinite);
			_eventPollTimer = new Timer(eventTimerCallback, null, TIMER_START_DELAY, Timeout.Infinite);
			_alarmPollTimer = new Timer(alarmTimerCallback, null, TIMER_START_DELAY, Timeout.Infinite);
			_tcpServerTimer = new Timer(tcpServerTimerCallback, null, TIMER_START_DELAY, Timeout.Infinite);
			// Subscribed after the timers are created but well before the first tick starts the
			// server, so no connection is accepted without the handler.
			_tcpServer.NewConnection += ACMNewConnection;
		}
		internal void StopACMListener()
		{
			try
			{
				// Cleared first so a callback already running does not re-arm its timer; the
				// Change calls then cancel any pending first or next run.
				_listenerActive = false;
				_pollTimer?.Change(Timeout.Infinite, Timeout.Infinite);
				_eventPollTimer?.Change(Timeout.Infinite, Timeout.Infinite);
				_alarmPollTimer?.Change(Timeout.Infinite, Timeout.Infinite);
				_tcpServerTimer?.Change(Timeout.Infinite, Timeout.Infinite);
				_tcpServer.Stop();
				_tcpServer.NewConnection -= ACMNewConnection;

				lock (_connectedACMClientsLock)
				{
					foreach (MilestoneSocket socket in _connectedACMClients.Values)
					{
						socket.Close();
					}
					// Inside the lock: a closed socket's disconnect handler walks the same list.
					_connectedACMClients.Clear();
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
		}
		/// <summary>
		/// Appends a NUL terminator, encodes the text as UTF-8 once and queues the same byte array
		/// on every identified socket; a snapshot of the values is iterated. Any exception is
		/// discarded, so a failed send does not reach the caller.
		/// </summary>
		public void SendToACM(string s)
		{
			try
			{
				Logger.Debug($"{DateTime.Now.ToString(ACM_DATE_TIME_STRING)} - BroadcastToACM Called : {s + "\0"}");
				var data = Encoding.UTF8.GetBytes(s + "\0");

				lock (_connectedACMClientsLock)
				{
					foreach (var sock in _connectedACMClients.Values.ToArray())
						sock.Enqueue(data);
					LastSentData = DateTime.Now;
				}
			}
			catch
			{
			}
		}
		/// <summary>
		/// Starts the TCP listener whenever it is not running while the service is active, so a
		/// listener that has stopped is started again on the next tick; then pokes each identified
		/// socket's send queue.
		/// </summary>
		private void ConnectedClientWatcher(object placeholder)
		{
			if (_listenerActive && !_tcpServer.ListenerRunning)
			{
				_tcpServer.Start();
			}

			try
			{
				lock (_connectedACMClientsLock)
				{
					// The snapshot and the lock keep the dictionary unchanged while every socket
					// is poked.
					foreach (MilestoneSocket socket in _connectedACMClients.Values.ToArray())
					{
						//poke the common buffer
						socket.PokeSendQueue();
					}
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
			finally
			{
				// start the timer from the beginning
				if (_listenerActive) _tcpServerTimer.Change(30, Timeout.Infinite);
			}
		}
		/// <summary>
		/// Drains both command queues on each tick and dispatches on the first pipe-separated
		/// field; a thrown exception stops the drain and leaves the remaining commands for the next
		/// tick.
		/// </summary>
		private void CommandWatcher(object placeholderObject)
		{
			Logger.Trace("Commandwatcher timer called");
			string cmd = string.Empty;

			// Send the absolute time, if the system is idle for more than 10 seconds
			if (LastSentData.AddSeconds(10) < DateTime.Now)
			{
				SdkCommandQueue.Enqueue($"RC999||||||");
			}

			try
			{
				// The priority queue is checked again before every dequeue, so a client command
				// arriving during a long drain is handled before the remaining internal commands.
				while (PriorityCommandQueue.Any() || SdkCommandQueue.Any())
				{
					if (PriorityCommandQueue.Count > 0)
					{
						PriorityCommandQueue.TryDequeue(out cmd);
					}
					else
					{
						SdkCommandQueue.TryDequeue(out cmd);
					}


					//safety valve in case we got a null value -- may cause issues with consumers
					if (string.IsNullOrEmpty(cmd))
						break;

					// A command with fewer than three fields throws on the index below; the catch
					// logs it and the rest of the queue waits for the next tick.
					var commandArray = cmd.TrimEnd().Split('|');
					// An empty third field becomes "-1".
					string serverID = commandArray[2] == string.Empty ? "-1" : commandArray[2];

					Logger.Info($"{DateTime.Now.ToString(ACM_DATE_TIME_STRING)} - Processing Command : {cmd}");

					switch (commandArray[0])
					{
						case "RC000":
							GetControllers();
							break;
						case "RC001":
							GetSubControllers();
							break;
						// Door queries run in a fixed order and FinishGetDoors sends the RR103 end
						// marker only after all four have sent their rows.
						case "RC002":
							GetDoorsAxis();
							GetDoorsHID();
							GetDoorsDorvevia();
							GetDoorsASSA();
							FinishGetDoors();
							break;
                        case "RC008":
							SetReaderMode(serverID, ReaderMode.AccessGranted);
							break;
						case "RC009":
							SetReaderMode(serverID, ReaderMode.AccessDenied);
							break;
						case "RC010":
							SetReaderMode(serverID, ReaderMode.FirstCardUnlock);
							break;
						case "RC011":
							SetReaderMode(serverID, ReaderMode.Unlock);
							break;
						case "RC012":
							MomentaryUnlock(serverID);
							break;
						case "RC013":
							SetReaderMode(serverID, ReaderMode.NoAccess);
							break;
						case "RC014":
							SetReaderMode(commandArray[2], ReaderMode.Lockdown);
							break;
						case "RC015":
							SetReaderMode(serverID, ReaderMode.FirstCard);
							break;
						case "RC016":
							SetReaderMode(serverID, ReaderMode.Toggle);
							break;
						case "RC017":
							SetReaderMode(serverID, ReaderMode.Card_PIN);
							break;
						case "RC018":
							SetReaderMode(serverID, ReaderMode.Card);
							break;
						case "RC022":
							SendPersonnelData(serverID);
							break;
						// Replies with the current time in ACM_DATE_TIME_STRING followed by empty
						// fields.
						case "RC999":
							SendToACM($"{"RR999"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}||||");
							break;
						case "ACKEVENT":
							var eventID = commandArray[1];
							var command = commandArray[2];
							break;
						default:
							break;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
				Logger.Error("Command that Failed : " + cmd);
			}
			finally
			{
				// reset the poll timer
				if (_listenerActive) _pollTimer.Change(COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
			}
		}
		/// <summary>
		/// Sends every buffered person, iterating a snapshot of the keys; when photo prebuffering
		/// is on and the photo is not loaded, it is fetched first. The send sits in finally, so a
		/// person whose photo fetch throws is still sent without a photo.
		/// </summary>
		internal void SendPersonnelData(string serverID)
		{
			foreach (var pid in PersonnelBuffer.Keys.ToArray())
			{
				MilestonePersonnel p = null;
				PersonnelBuffer.TryGetValue(pid, out p);
				if (p != null)
				{
					try
					{
						// RC022 is a live request, since the db personnel pic may have changed
						if (!string.IsNullOrEmpty(p.PhotoFilename))
						{

							if (PrebufferPersonnelPhotos && !string.IsNullOrEmpty(p.PhotoFilename) && string.IsNullOrEmpty(p.Photo))
							{
								GetPersonnelPhotoFromServer(p);
							}
						}
					}
					catch { }
					finally
					{
						SendToACM(p.GetFormattedPersonnel());
					}
				}
			}
		}

		/// <summary>
		/// Expects an address of four dot-separated parts: driver, controller, subcontroller and
		/// reader, where the reader part may carry a letter prefix. The driver's model picks the
		/// device number and command format, and a non-empty command is written as a new file in
		/// that driver's Commands folder. A mode that the chosen generator does not handle yields
		/// an empty string and no file.
		/// </summary>
		private void SetReaderMode(string address, ReaderMode mode)
		{
			string[] deviceAddress = address.Split('.');
			double driverAddress = Double.Parse(deviceAddress[0]);
			int controllerAddress = Int32.Parse(deviceAddress[1]);
			int subcontrollerAddress = Int32.Parse(deviceAddress[2]);
			int reader = Int32.Parse(NUMERIC.Replace(deviceAddress[3], ""));
			string readerIsoAddress = string.Empty;
			string cm0 = string.Empty;

			switch (DriverLookup[driverAddress])
			{
				case ControllerModel.Azure:
				case ControllerModel.Dorvevia:
					// Two readers per subcontroller: reader n of subcontroller s is device 2*s + n
					// - 1. Example: "3.1.2.R2" gives 2*2 + 1 = 5, and Unlock becomes "308 1 5 3".
					readerIsoAddress = (2 * subcontrollerAddress + (reader - 1)).ToString();
					cm0 = GenerateReaderCommand(controllerAddress, readerIsoAddress, mode);
					break;
				case ControllerModel.Axis:
					// Reader n maps to device n - 1, independent of the subcontroller.
					readerIsoAddress = (reader - 1).ToString();
					cm0 = GenerateReaderCommand(controllerAddress, readerIsoAddress, mode);
					break;
				case ControllerModel.HID:
					// Reader 1 maps to "0"; any other reader number maps to "16".
					readerIsoAddress = reader == 1 ? "0" : "16";
					cm0 = GenerateHidReaderCommand(controllerAddress, subcontrollerAddress, readerIsoAddress, mode);
					break;
				case ControllerModel.Assa:
					cm0 = GenerateAssaReaderCommand(controllerAddress, subcontrollerAddress, mode);
					break;
				default:
					break;
			}

			if (!string.IsNullOrEmpty(cm0))
			{
				// A new GUID names each file so separate commands never overwrite each other; the
				// folder uses the first address part as written, not the parsed number.
				using (StreamWriter writer = new StreamWriter($"{RemotePath}\\Drivers\\{deviceAddress[0]}\\Commands\\{Guid.NewGuid()}.cm0"))
				{
					writer.WriteLine(cm0);
				}
			}
		}
		/// <summary>
		/// Opcode 308 with controller, device and a mode numeral from 1 to 8; AccessGranted and
		/// AccessDenied fall to the default, so RC008 and RC009 produce no file for these models.
		/// </summary>
		private string GenerateReaderCommand(int controllerAddress, string deviceAddress, ReaderMode mode)
		{
			string cm0 = string.Empty;
			switch (mode)
			{
				case ReaderMode.NoAccess:
					cm0 = $"308 {controllerAddress} {deviceAddress} {1}";
					break;
				case ReaderMode.FirstCardUnlock:
					cm0 = $"308 {controllerAddress} {deviceAddress} {2}";
					break;
				case ReaderMode.Unlock:
					cm0 = $"308 {controllerAddress} {deviceAddress} {3}";
					break;
				case ReaderMode.Card:
					cm0 = $"308 {controllerAddress} {deviceAddress} {4}";
					break;
				case ReaderMode.Lockdown:
					cm0 = $"308 {controllerAddress} {deviceAddress} {5}";
					break;
				case ReaderMode.Card_PIN:
					cm0 = $"308 {controllerAddress} {deviceAddress} {6}";
					break;
				case ReaderMode.FirstCard:
					cm0 = $"308 {controllerAddress} {deviceAddress} {7}";
					break;
				case ReaderMode.Toggle:
					cm0 = $"308 {controllerAddress} {deviceAddress} {8}";
					break;
				default:
					break;
			}
			return cm0;
		}
		/// <summary>
		/// Opcode 307 with controller, subcontroller and device; only Lockdown (0) and
		/// FirstCardUnlock (1) produce a command, and every other mode returns an empty string.
		/// </summary>
		private string GenerateHidReaderCommand(int controllerAddress, int subcontrollerAddress, string deviceAddress, ReaderMode mode)
		{
			string cm0 = string.Empty;
			switch (mode)
			{
				case ReaderMode.Lockdown:
					cm0 = $"307 {controllerAddress} {subcontrollerAddress} {deviceAddress} {0}";
					break;
				case ReaderMode.FirstCardUnlock:
					cm0 = $"307 {controllerAddress} {subcontrollerAddress} {deviceAddress} {1}";
					break;
				default:
					break;
			}
			return cm0;
		}
		/// <summary>
		/// The device number is twice the subcontroller, e.g. subcontroller 3 gives 6;
		/// AccessGranted and AccessDenied use opcode 307 with last field 1 or 0 instead.
		/// </summary>
		private string GenerateAssaReaderCommand(int controllerAddress, int subcontrollerAddress, ReaderMode mode)
		{
			string cm0 = string.Empty;
			switch (mode)
			{
				case ReaderMode.FirstCardUnlock:
					cm0 = $"308 {controllerAddress} {subcontrollerAddress * 2} 2";
					break;
				case ReaderMode.Unlock:
					cm0 = $"308 {controllerAddress} {subcontrollerAddress * 2} 5";
					break;
				case ReaderMode.AccessGranted:
					cm0 = $"307 {controllerAddress} {subcontrollerAddress} 1 1";
					break;
				case ReaderMode.AccessDenied:
					cm0 = $"307 {controllerAddress} {subcontrollerAddress} 1 0";
					break;
				default:
					break;
			}
			return cm0;
		}
		/// <summary>
		/// Parses the address the same way as SetReaderMode, but an unknown driver becomes
		/// Unsupported instead of throwing, so no file is written; all errors are logged here and
		/// do not reach CommandWatcher.
		/// </summary>
		private void MomentaryUnlock(string address)
		{
			try
			{
				string[] addressArray = address.Split('.');
				double driverAddress = Double.Parse(addressArray[0]);
				int controller = Int32.Parse(addressArray[1]);
				int subcontroller = Int32.Parse(addressArray[2]);
				int reader = Int32.Parse(NUMERIC.Replace(addressArray[3], "")); //strip out non-numerics, in case the address is D# instead of R#
				string readerAddress = string.Empty;
				string cm0 = string.Empty;

				ControllerModel model = ControllerModel.Unsupported;
				if (!DriverLookup.TryGetValue(driverAddress, out model)) model = ControllerModel.Unsupported;

				Logger.Debug($"Attempting to parse command: DriverAddress = {driverAddress}; DriverModel={model}; Controller = {controller}; Subcontroller = {subcontroller}; TempDeviceAddress = {reader}");

				switch (model)
				{
					case ControllerModel.Azure:
					case ControllerModel.Dorvevia:
						// Example: "3.1.2.D2" strips to reader 2, giving device 2*2 + 1 = 5 and
						// command "311 1 5".
						readerAddress = (2 * subcontroller + (reader - 1)).ToString(); //alternating readers
						cm0 = $"311 {controller} {readerAddress}";
						break;
					case ControllerModel.Axis:
						readerAddress = (reader - 1).ToString();
						cm0 = $"311 {controller} {readerAddress}";
						break;
					case ControllerModel.HID:
						readerAddress = reader == 1 ? "0" : "16";
						cm0 = $"307 {controller} {subcontroller} {readerAddress} {2}";
						break;
					case ControllerModel.Assa:
						cm0 = $"311 {controller} {subcontroller * 2} ";
						break;
					default:
						break;
				}
				Logger.Debug($"Command is : {cm0}");

				if (!string.IsNullOrEmpty(cm0))
				{
					var clientPath = $"{RemotePath}\\Drivers\\{addressArray[0]}\\Commands\\{Guid.NewGuid()}.cm0";
					Logger.Debug($"Attempting to write Command to : {clientPath}");

					using (StreamWriter writer = new StreamWriter(clientPath))
					{
						writer.WriteLine(cm0);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
		}
		/// <summary>
		/// Registers the handlers, then stores the socket as unidentified by remote address; a
		/// second connection from the same address replaces the first entry, and the older socket
		/// is not closed here.
		/// </summary>
		private void ACMNewConnection(object sender, ISNewSocketEventArgs args)
		{
			MilestoneSocket client = args.socket;
			client.DisconnectedEvent += SocketDisconnected;
			client.DataAvailable += ACMDataReceived;

			lock (_connectedACMClientsLock)
			{
				if (!_connectedButNotIdentified.ContainsKey(client.RemoteAddress))
				{
					_connectedButNotIdentified.Add(client.RemoteAddress, client);
				}
				else
				{
					// this could happen if a client disconnects, then re-connects quickly and
					// doesn't have a chance to be removed from the !connected && identified queue.

					// remove the old connection, insert this one into the queue
					_connectedButNotIdentified.Remove(client.RemoteAddress);
					_connectedButNotIdentified.Add(client.RemoteAddress, client);
				}

				// Reading starts while the lock is held, so a received RC600 cannot look for this
				// socket before its entry exists.
				client.BeginRead();
			}
		}
		/// <summary>
		/// Removes an identified entry only if it refers to this socket and the socket reports it
		/// is no longer connected; the socket's unidentified entry, if any, is left in place.
		/// </summary>
		private void SocketDisconnected(object sender)
		{
			MilestoneSocket socket = (MilestoneSocket)sender;

			lock (_connectedACMClientsLock)
			{
				// Clients are kept under the name they log on with; a closed socket has no remote address.
				foreach (string id in new List<string>(_connectedACMClients.Keys))
				{
					if (_connectedACMClients[id] == socket && !socket.Connected)
					{
						_connectedACMClients.Remove(id);
					}
				}
			}
			// Any disconnect clears the sent-photo list, so every person's record is pushed again
			// on their next access event.
			_sentUserPhotos.Clear();
		}
		/// <summary>
		/// Handles notifications of newly buffered data for a socket; whole NUL-terminated messages
		/// are consumed from the front of the socket's buffer and any partial message is kept for
		/// the next call.
		/// </summary>
		private void ACMDataReceived(object sender)
		{
			try
			{
				MilestoneSocket socket = (MilestoneSocket)sender;

				// return if the socket is already being processed, otherwise mark it as processing
				lock (socket.ProcessingDataLock)
				{
					// A notification arriving while this socket is already being processed returns
					// at once; its bytes remain in the buffer for the active or a later call.
					if (socket.ProcessingData)
					{
						return;
					}
					else
					{
						socket.ProcessingData = true;
					}
				}

				// finally block in case processing buffer throws
				try
				{
					// Process inbound data
					byte[] data = socket.ReceivedDataBuffer.ToArray();
					Logger.Info($"ACMDataReceived() - {Encoding.UTF8.GetString(data)}");
					// The last element is either empty, when the buffer ends in NUL, or an
					// unfinished message, so Take(Length - 1) skips it. Example: "A\0B\0C" splits
					// into A, B, C; A and B are handled and C stays buffered.
					var messages = Encoding.UTF8.GetString(data).Split('\0');
					
					foreach (string message in messages.Take(messages.Length - 1))
					{
						// Contains, not a prefix test: any message with RC600 anywhere in it is
						// treated as an identification.
						if (message.Contains("RC600"))
						{
							// tell the container that this unidentified client is now identified
							var messageData = message.Split('|');
							lock (_connectedACMClientsLock)
							{
								// The client's id is the third pipe-separated field of the RC600
								// message.
								string id = messageData[2];
								// An id already held by another socket is moved to this socket; in
								// that case this socket's unidentified entry is left in place.
								if (_connectedACMClients.ContainsKey(id) && _connectedACMClients[id] != socket)
								{
									_connectedACMClients.Remove(id);
									_connectedACMClients.Add(id, socket);
								}
								else
								{
									// The unidentified dictionary is keyed by address, so the
									// socket is found by comparing values.
									foreach (string key in _connectedButNotIdentified.Keys.ToArray())
									{
										if (_connectedButNotIdentified[key] == socket)
										{
											_connectedButNotIdentified.Remove(key);
											_connectedACMClients.Add(id, socket);

											// have to use _iniFile because this is in the asynchronous Listening thread
											var lastEventId = _iniFile.Read($"{id}", "LastEventID");
											var lastAlarmId = _iniFile.Read($"{id}", "LastAlarmID");
											long eventId = 0;
											long alarmId = 0;
											Int64.TryParse(lastEventId, out eventId);
											Int64.TryParse(lastAlarmId, out alarmId);
											break;
										}
									}
								}
							}
						}
						else if (!string.IsNullOrEmpty(message))
						{
							// Every other non-empty message becomes a command for CommandWatcher.
							PriorityCommandQueue.Enqueue(message);
						}

						lock (_connectedACMClientsLock)
						{
							// remove the processed message from the buffer
							if (!string.IsNullOrEmpty(message))
							{
								// Removes the message's UTF-8 bytes plus its NUL from the front of
								// the buffer, which holds only because messages are handled in the
								// order they arrived.
								socket.RemoveFromBuffer(0, Encoding.UTF8.GetByteCount(message) + 1);
							}
						}
					}
				}
				catch (Exception ex)
				{
					Logger.Error(ex);
				}
				finally
				{
					// Released in finally so an exception while processing does not leave the
					// socket marked busy.
					lock (socket.ProcessingDataLock)
					{
						socket.ProcessingData = false;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
		}
		/// <summary>
		/// First sends every unacknowledged Events row with ID above LastEventID, then applies and
		/// deletes personnel notifications. For credential events the matching person's record is
		/// sent before the event, at most once per person until a disconnect clears the list.
		/// LastEventID becomes the highest ID seen, and stays unchanged when no rows come back.
		/// </summary>
		private void PollDatabaseForEvents(object someObject)
		{
			try
			{
				Logger.Debug($"PollDatabaseForEvents() - LastEventId : {LastEventID} ");
				DataSet ds = new DataSet();
				long new_lastEvt = 0;

				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							p.SelectCommand = cmd;
							cmd.CommandText = $"SELECT * FROM Events WHERE ID > {LastEventID} AND User_Ack_Date IS NULL";
							p.Fill(ds);
						}
					}
				}

				foreach (DataRow row in ds.Tables[0].Rows)
				{
					string eventID = Convert.ToString(row["Event_ID"]);
					DateTime logDate = (DateTime)row["Date"];
					// Time of day comes from Time_String split on colons and the date from Date;
					// e.g. "13:07:09" gives hour 13, minute 7, second 9.
					string[] timeArray = Convert.ToString(row["Time_String"]).Split(':');
					string controllerAddress = Convert.ToString(row["Address"]);
					DateTime eventTime = new DateTime(logDate.Year, logDate.Month, logDate.Day, Int32.Parse(timeArray[0]), Int32.Parse(timeArray[1]), Int32.Parse(timeArray[2]));
					// A NULL Data becomes 0; its text form is what the credential lookup below
					// compares against.
					double data1 = !row["Data"].Equals(DBNull.Value) ? Convert.ToDouble(row["Data"]) : 0;
					string data2 = !row["Data2"].Equals(DBNull.Value) ? Convert.ToString(row["Data2"]) : string.Empty;
					data2 = data2.Trim('\0');
					long id = Convert.ToInt64(row["ID"]);

					// The maximum is tracked rather than the last row, since the query has no
					// ORDER BY.
					if (new_lastEvt < id)
					{
						new_lastEvt = id;
					}
					// Layout: event id, time, address, an empty field, data1, data2, row ID, then
					// a trailing pipe.
					string evt = $"{eventID}|{eventTime.ToString(ACM_DATE_TIME_STRING)}|{controllerAddress}|{""}|{data1}|{data2}|{id}|";
					Logger.Info($"PollDatabaseForEvents Sending data : {evt}");

					// if it's a person, check to see if we have their ID and photo in a buffer -- if not, send their data and Photo (potentially slow!)
					if (ACCESS_EVENT.Contains(eventID.ToUpper()))
					{
						// First buffered person whose credential list contains the text form of
						// data1; a snapshot list is searched.
						MilestonePersonnel p = PersonnelBuffer.Values.ToList().FirstOrDefault(personel => personel.Credentials.Contains(data1.ToString()));
						if (p != null && !_sentUserPhotos.Contains(p.ID))
						{
							// The record is sent only when the photo has not been loaded yet; the
							// ID is marked as sent either way, so a person whose photo is already
							// loaded is not sent from here.
							if (!string.IsNullOrEmpty(p.PhotoFilename) && string.IsNullOrEmpty(p.Photo))
							{
								GetPersonnelPhotoFromServer(p);
								SendToACM(p.GetFormattedPersonnel());
							}
							_sentUserPhotos.Add(p.ID);
						}
					}

					// Sent after any personnel record, so the client already has the person when
					// the event arrives.
					SendToACM(evt);
				}

				// update buffers only if there are rows in the DataSet
				if (ds.Tables[0].Rows.Count > 0)
				{
					LastEventID = new_lastEvt;
				}

				// Update personnel if necessary
				DataSet notificationsDS = new DataSet();

				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							p.SelectCommand = cmd;
							// Both commands match the same two values, so notifications just read
							// are removed and are not applied again on the next poll.
							cmd.CommandText = "SELECT * FROM Notifications WHERE Command = 'Update_Personnel' OR Command = 'Delete_Personnel'";
							p.Fill(notificationsDS);

							cmd.CommandText = "Delete from Notifications WHERE command = 'Update_Personnel' OR Command = 'Delete_Personnel'";
							cmd.ExecuteNonQuery();
						}
					}
				}
				List<double> updatedPersonnel = new List<double>();
				foreach (DataRow row in notificationsDS.Tables[0].Rows)
				{
					// Record_ID is read as a double; its text form, e.g. 42 as "42", matches the
					// PersonnelBuffer keys for whole-number IDs.
					double recordID = (double)row["Record_ID"];
					if (((string)row["Command"]).Equals("Update_Personnel", StringComparison.InvariantCultureIgnoreCase))
					{
						// Reloads that person with credentials and photo and broadcasts the
						// updated record.
						GetSinglePersonnelFromDB(((double)row["Record_ID"]).ToString());
					}
					if (((string)row["Command"]).Equals("Delete_Personnel", StringComparison.InvariantCultureIgnoreCase))
					{
						// A deletion only drops the person from the buffer; nothing is sent to
						// clients.
						if (PersonnelBuffer.ContainsKey(recordID.ToString()))
						{
							MilestonePersonnel temp = null;
							PersonnelBuffer.TryRemove(recordID.ToString(), out temp);
						}
					}
				}

				Logger.Debug($"PollDatabaseForEvents() completed. - New LastEventId : {LastEventID} ");
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
			finally
			{
				// reset the poll timer
				if (_listenerActive) _eventPollTimer.Change(COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
			}
		}
		/// <summary>
		/// Sends every Alarms row with ID above LastAlarmID in the same record layout as events,
		/// with no acknowledgement filter and no personnel lookup; LastAlarmID becomes the highest
		/// ID sent and stays unchanged when no rows come back.
		/// </summary>
		private void PollDatabaseForAlarms(object someObject)
		{
			long alarmID = 0;
			string sql = string.Empty;
			try
			{
				Logger.Debug($"PollDatabaseForAlarms() - LastEventId : {LastEventID} ");

				DataTable ds = new DataTable();

				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							cmd.CommandText = $"SELECT * FROM Alarms WHERE ID > " + LastAlarmID.ToString();
							sql = cmd.CommandText;
							p.SelectCommand = cmd;
							p.Fill(ds);

							foreach (DataRow row in ds.Rows)
							{
								string eventID = (string)row["Event_ID"];
								DateTime logDate = (DateTime)row["Date"];
								string[] timeArray = ((string)row["Time_String"]).Split(':');
								string controllerAddress = (string)row["Address"];
								DateTime eventTime = new DateTime(logDate.Year, logDate.Month, logDate.Day, Int32.Parse(timeArray[0]), Int32.Parse(timeArray[1]), Int32.Parse(timeArray[2]));
								double data1 = !row["Data"].Equals(DBNull.Value) ? Convert.ToDouble(row["Data"]) : 0;
								string data2 = !row["Data2"].Equals(DBNull.Value) ? (string)row["Data2"] : string.Empty;
								long id = Convert.ToInt64(row["ID"]);
								if (alarmID < id)
								{
									alarmID = id;
								}
								string evt = $"{eventID}|{eventTime.ToString(ACM_DATE_TIME_STRING)}|{controllerAddress}|{ ""}|{data1}|{data2}|{id}|";

								Logger.Info("Data Received : " + DateTime.Now.ToString(ACM_DATE_TIME_STRING) + " - " + evt);
								SendToACM(evt);
							}
							// update buffers only if there are rows in the DataSet
							if (ds.Rows.Count > 0)
							{
								LastAlarmID = alarmID;
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				// The logged text includes the query, which has LastAlarmID in it.
				Logger.Error(ex, $"Failed on the following Query : [{sql}]\n");
			}
			finally
			{
				// reset the poll timer
				if (_listenerActive) _alarmPollTimer.Change(COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
			}
		}

		// reads the driver table directly instead of going through the IS2000 library
		internal void GetDriverInfo()
		{
			try
			{
				DataTable ds = new DataTable();

				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							p.SelectCommand = cmd;
							cmd.CommandText = "SELECT Driver_ID, Driver_Type FROM Drivers";
							p.SelectCommand = cmd;
							p.Fill(ds);

						}
					}
				}
				foreach (DataRow row in ds.Rows)
				{
					// Rows with a NULL or zero Driver_ID or an empty Driver_Type are skipped;
					// other unknown types are still stored as Unsupported.
					double driverAddress = row["Driver_ID"] is DBNull ? 0 : Convert.ToDouble(row["Driver_ID"]);
					string driverType = row["Driver_Type"] is DBNull ? string.Empty : (string)row["Driver_Type"];
					if (driverAddress != 0d && !string.IsNullOrEmpty(driverType))
					{
						ControllerModel type = ControllerModel.Unsupported;
						switch (driverType)
						{
							case DORVEVIA:
								type = ControllerModel.Dorvevia;
								break;
							case AXIS:
								type = ControllerModel.Axis;
								break;
							case HID:
								type = ControllerModel.HID;
								break;
							case AZURE:
								type = ControllerModel.Azure;
								break;
							case ASSA:
								type = ControllerModel.Assa;
								break;
						}
						DriverLookup.Add(driverAddress, type);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
		}
		/// <summary>
		/// Loads all personnel and all credentials in two queries, then joins them in memory with
		/// DataTable.Select for each person. Existing buffer entries are updated in place, so their
		/// loaded Photo and credential list carry over; credentials are only added, never removed.
		/// Each person's record is broadcast after the merge.
		/// </summary>
		internal void GetPersonnelFromDB()
		{
			try
			{
				StringBuilder credentialStringBuilder = new StringBuilder();
				DataTable personnelTable = new DataTable();
				DataTable credentialsTable = new DataTable();
				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							cmd.CommandText = "SELECT ID, First_Name, Last_Name, Photo FROM Personnel";
							p.SelectCommand = cmd;
							p.Fill(personnelTable);
						}
					}
				}

				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							cmd.CommandText = "SELECT Record_ID, Credential_Number, Status, Activate_Date, De_Activate_Date FROM Credentials";
							p.SelectCommand = cmd;
							p.Fill(credentialsTable);
						}
					}
				}
				foreach (DataRow row in personnelTable.Rows)
				{
					credentialStringBuilder.Clear();
					string firstName = row["First_Name"] is DBNull ? string.Empty : (string)row["First_Name"];
					string lastName = row["Last_Name"] is DBNull ? string.Empty : (string)row["Last_Name"];
					string photoFilename = row["Photo"] is DBNull ? string.Empty : (string)row["Photo"];
					string id = row["ID"].ToString();

					MilestonePersonnel temp = null;
					if (!PersonnelBuffer.ContainsKey(id))
					{
						temp = new MilestonePersonnel()
						{
							FirstName = firstName,
							LastName = lastName,
							ID = id,
							PhotoFilename = photoFilename
						};
						PersonnelBuffer.TryAdd(id, temp);
					}
					else // PersonnelBuffer.ContainsKey(id) is true
					{
						temp = PersonnelBuffer[id];
						temp.FirstName = firstName;
						temp.LastName = lastName;
						temp.PhotoFilename = photoFilename;
					}

					// Photos are fetched here only when prebuffering is enabled.
					if (temp.PhotoFilename != string.Empty && PrebufferPersonnelPhotos)
					{
						GetPersonnelPhotoFromServer(temp);
					}

					// The filter is built from the personnel ID, e.g. "Record_ID = 42", so the ID
					// must be numeric text.
					foreach (DataRow credentialRow in credentialsTable.Select($"Record_ID = {id}"))
					{
						if (credentialRow["Credential_Number"] != null)
						{
							string credential_Number = credentialRow["Credential_Number"].ToString();
							// Duplicates are skipped, so repeated loads do not grow the list.
							if (!temp.Credentials.Contains(credential_Number))
							{
								temp.Credentials.Add(credential_Number);
							}
						}
					}
					SendToACM(temp.GetFormattedPersonnel());
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
		}
		/// <summary>
		/// Same merge as GetPersonnelFromDB for one ID, but the photo is fetched whenever a
		/// filename exists, whatever the prebuffer setting, and blank or "0" credential numbers are
		/// not added.
		/// </summary>
		private void GetSinglePersonnelFromDB(string id)
		{
			try
			{
				StringBuilder credentialStringBuilder = new StringBuilder();
				DataSet personnelData = new DataSet();
				DataSet credentialsData = new DataSet();
				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							cmd.CommandText = "SELECT ID, First_Name, Last_Name, Photo FROM Personnel WHERE id =" + id;
							p.SelectCommand = cmd;
							p.Fill(personnelData);
						}
					}
				}

				using (DbConnection cn = DbFactory.CreateConnection())
				{
					using (DbCommand cmd = DbFactory.CreateCommand())
					{
						using (DbDataAdapter p = DbFactory.CreateDataAdapter())
						{
							cn.ConnectionString = AccessControlDB;
							cmd.Connection = cn;
							cn.Open();
							SetAppRole(cmd);

							cmd.CommandText = "SELECT Record_ID, Credential_Number, Status, Activate_Date, De_Activate_Date FROM Credentials WHERE record_ID = " + id;
							p.SelectCommand = cmd;
							p.Fill(credentialsData);
						}
					}
				}
				foreach (DataRow row in personnelData.Tables[0].Rows)
				{
					credentialStringBuilder.Clear();
					string firstName = row["First_Name"] is DBNull ? string.Empty : (string)row["First_Name"];
					string lastName = row["Last_Name"] is DBNull ? string.Empty : (string)row["Last_Name"];
					string photoFilename = row["Photo"] is DBNull ? string.Empty : (string)row["Photo"];
					string personnelID = row["ID"].ToString();

					MilestonePersonnel temp = null;
					if (!PersonnelBuffer.ContainsKey(personnelID))
					{
						temp = new MilestonePersonnel()
						{
							FirstName = firstName,
							LastName = lastName,
							ID = personnelID,
							PhotoFilename = photoFilename
						};
						PersonnelBuffer.TryAdd(personnelID, temp);
					}
					else
					{
						temp = PersonnelBuffer[personnelID];
						temp.FirstName = firstName;
						temp.LastName = lastName;
						temp.PhotoFilename = photoFilename;
					}

					if (!string.IsNullOrEmpty(temp.PhotoFilename))
					{
						GetPersonnelPhotoFromServer(temp);
					}

					foreach (DataRow credentialRow in credentialsData.Tables[0].Select($"Record_ID = {personnelID}"))
					{
						if (!string.IsNullOrEmpty((string)credentialRow["Credential_Number"]) && !((string)credentialRow["Credential_Number"]).Equals("0"))
						{
							string credential_Number = credentialRow["Credential_Number"].ToString();
							if (!temp.Credentials.Contains(credential_Number))
							{
								temp.Credentials.Add(credential_Number);
							}
						}
					}
					SendToACM(temp.GetFormattedPersonnel());
				}
			}
			catch (Exception ex)
			{
				Logger.Error(ex);
			}
		}
		/// <summary>
		/// Looks up the BLOB by the person's photo filename through a parameter, scales the image
		/// to PhotoWidth by PhotoHeight, re-encodes it as JPEG and stores the Base64 text in
		/// p.Photo. No row or a NULL BLOB leaves Photo unchanged, as does any error, which is
		/// logged with the query.
		/// </summary>
		private void GetPersonnelPhotoFromServer(MilestonePersonnel p)
		{
			string sql = string.Empty;
			try
			{
				string photoString = string.Empty;
				if (p.PhotoFilename != string.Empty)
				{
					using (DbConnection cn = DbFactory.CreateConnection())
					{
						using (DbCommand cmd = DbFactory.CreateCommand())
						{
							using (DbDataAdapter q = DbFactory.CreateDataAdapter())
							{
								cn.ConnectionString = AccessControlDB;
								cmd.Connection = cn;
								cn.Open();
								SetAppRole(cmd);

								// FILE is a reserved word in SQL Server, hence the brackets in
								// that dialect.
								cmd.CommandText = DBType == DatabaseType.SqlServer ? "SELECT BLOBData from personnel_photos where personnel_photos.[file] = @file" : "SELECT BLOBData from personnel_photos where personnel_photos.file = @file";
								DbParameter fileParameter = cmd.CreateParameter();
								fileParameter.ParameterName = "@file";
								fileParameter.Value = p.PhotoFilename;
								cmd.Parameters.Add(fileParameter);
								sql = cmd.CommandText;
								object result = cmd.ExecuteScalar();
								if (result != null && result != DBNull.Value)
								{
									using (System.IO.MemoryStream memoryStream = new System.IO.MemoryStream((byte[])cmd.ExecuteScalar()))
									{
										System.Drawing.Image image = UImage.ScaleToFixedSize(System.Drawing.Image.FromStream(memoryStream), PhotoWidth, PhotoHeight);
										MemoryStream ms2 = new MemoryStream();
										image.Save(ms2, ImageFormat.Jpeg);
										photoString = Convert.ToBase64String(ms2.ToArray());
										p.Photo = photoString;
									}
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.Error("GetPersonnelPhotoFromServer() - Could not retrieve personnel photo for User ID :[" + p.ID + "]; photo file name : [" + p.PhotoFilename + "]");
				Logger.Error(ex, "Sql that failed : " + sql + "\n");
			}
		}
		/// <summary>
		/// Sends one RR001 record per controller in three groups of controller types, each with its
		/// status from ISLibFunctions, then the RR101 end marker; exceptions are not caught here
		/// and end up in CommandWatcher's catch.
		/// </summary>
		private void GetControllers()
		{
			DataTable ds = new DataTable();
			int status = 0;
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						cmd.CommandText = $"SELECT Address, Description, Controller_Type FROM Controllers WHERE controller_Type = 26000 OR controller_Type = 19000";
						p.SelectCommand = cmd;
						p.Fill(ds);
					}
				}
			}
			foreach (DataRow row in ds.Rows)
			{
				string controllerAddress = (string)row["Address"];
				string controllerName = Convert.ToString(row["Description"]);
				status = ISLibFunctions.Get_Controller_Status3(controllerAddress);
				// Fields: tag, time, address, description, an empty field, then status.
				string s = string.Format("{0}|{1}|{2}|{3}||{4}|", "RR001", DateTime.Now.ToString(ACM_DATE_TIME_STRING), controllerAddress, controllerName, status);
				SendToACM(s);
			}
			// Clear removes only the rows; the next Fill adds into the same columns.
			ds.Clear();
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						cmd.CommandText = $"SELECT Address, Description, Controller_Type FROM Controllers WHERE controller_Type like '1200%' or controller_type like '2200%'";
						p.SelectCommand = cmd;
						p.Fill(ds);
					}
				}
			}
			foreach (DataRow row in ds.Rows)
			{
				string controllerAddress = (string)row["Address"];
				string controllerName = Convert.ToString(row["Description"]);
				status = ISLibFunctions.Get_Controller_Status3(controllerAddress);
				string s = string.Format("{0}|{1}|{2}|{3}||{4}|", "RR001", DateTime.Now.ToString(ACM_DATE_TIME_STRING), controllerAddress, controllerName, status);
				SendToACM(s);
			}
			ds.Clear();
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						cmd.CommandText = $"SELECT Address, Description, Controller_Type FROM Controllers WHERE controller_Type = '28000'";
						p.SelectCommand = cmd;
						p.Fill(ds);
					}
				}
			}
			foreach (DataRow row in ds.Rows)
			{
				string controllerAddress = (string)row["Address"];
				string controllerName = Convert.ToString(row["Description"]);
				status = ISLibFunctions.Get_Controller_Status3(controllerAddress);
				string s = string.Format("{0}|{1}|{2}|{3}||{4}|", "RR001", DateTime.Now.ToString(ACM_DATE_TIME_STRING), controllerAddress, controllerName, status);
				SendToACM(s);
			}
			string t = string.Format("{0}|{1}|||", "RR101", DateTime.Now.ToString(ACM_DATE_TIME_STRING));
			SendToACM(t);
		}
		/// <summary>
		/// Sends one RR002 record per subcontroller of the listed types, holding controller,
		/// subcontroller address and description, then the RR102 end marker.
		/// </summary>
		private void GetSubControllers()
		{
			DataTable ds = new DataTable();
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						Logger.Info("Attempting to retrieve subcontrollers.");
						cmd.CommandText = $"SELECT Address, Controller_Address, Description from Sub_Controllers WHERE sub_controller_type = '26100' OR sub_controller_type like '121%' OR sub_controller_type like '191%' OR sub_controller_type like '22%' OR sub_controller_type ='28100'";
						p.SelectCommand = cmd;
						p.Fill(ds);
					}
				}
			}
			foreach (DataRow row in ds.Rows)
			{
				string subControllerAddress = (string)row["Address"];
				string subControllerName = Convert.ToString(row["Description"]);
				string controllerAddress = (string)row["Controller_Address"];
				string s = string.Format("{0}|{1}|{2}|{3}|{4}|", "RR002", DateTime.Now.ToString(ACM_DATE_TIME_STRING), controllerAddress, subControllerAddress, subControllerName);
				SendToACM(s);
			}
			string t = string.Format("{0}|{1}|||", "RR102", DateTime.Now.ToString(ACM_DATE_TIME_STRING));
			SendToACM(t);
		}
		/// <summary>
		/// Handles readers on controller types 12000 and 22000. Each reader is sent twice as RR003,
		/// once with its R address rewritten to D and once as stored, followed by its linked inputs
		/// and outputs that exist in the monitoring query. Afterwards every monitoring point is
		/// sent again with an empty reader field, so linked points go out twice.
		/// </summary>
		private void GetDoorsDorvevia()
		{
			int status = 0;
			DataTable doorTable = new DataTable();
			DataTable monitoringTable = new DataTable();
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						cmd.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status,Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address, Controllers.Address as ControllerAddress, Devices.Reader_Settings
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type IN (12000, 22000) AND Devices.Device_Type like '%Reader' ";
						p.SelectCommand = cmd;
						p.Fill(doorTable);

						cmd.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type IN (12000, 22000) AND Devices.Device_Type not like '%Reader' ";
						p.SelectCommand = cmd;
						p.Fill(monitoringTable);
					}
				}
			}
			foreach (DataRow row in doorTable.Rows)
			{
				List<string> monitoringAddresses = new List<string>();
				string subAddress = (string)row["Sub_Controller_Address"];
				string socialID = (string)row["Address"];
				string name = (string)row["Description"];
				string s = null;
				// Every R becomes D, e.g. "1.2.R1" becomes "1.2.D1"; this is used as the reader
				// field of every record for this door.
				string reader = socialID.Replace("R", "D");
				string contact = string.Empty;
				string strike = string.Empty;

				status = 0;
				// A negative subcontroller means the point is not wired. Status is contact status
				// times ten plus strike status, e.g. contact 1 and strike 0 give 10; the (int)
				// casts need integer columns.
				if ((int)row["Door_Contact_Sub_Controller"] >= 0)
				{
					// Inputs are addressed as controller.subcontroller.I<n> and outputs as
					// controller.subcontroller.O<n>, matching the Address column of the monitoring
					// query.
					contact = $"{row["ControllerAddress"]}.{row["Door_Contact_Sub_Controller"]}.I{row["Door_Contact_Address"]}";
					monitoringAddresses.Add(contact);
					status = ISLibFunctions.Get_Dev_Status(contact) * 10;
				}

				if ((int)row["Door_Strike_Sub_Controller"] >= 0)
				{
					strike = $"{row["ControllerAddress"]}.{row["Door_Strike_Sub_Controller"]}.O{row["Door_Strike_Address"]}";
					monitoringAddresses.Add(strike);
					status += ISLibFunctions.Get_Dev_Status(strike);
				}

				if ((int)row["REX1_Sub_Controller"] >= 0)
				{
					monitoringAddresses.Add($"{row["ControllerAddress"]}.{row["REX1_Sub_Controller"]}.I{row["REX1_Address"]}");
				}

				if ((int)row["REX2_Sub_Controller"] >= 0)
				{
					monitoringAddresses.Add($"{row["ControllerAddress"]}.{row["REX2_Sub_Controller"]}.I{row["REX2_Address"]}");
				}

				s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{reader}|{name}|{status}|{reader}";
				SendToACM(s);
				s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{socialID}|{name}|{status}|{reader}";
				SendToACM(s);

				foreach (string address in monitoringAddresses)
				{
					// Exact address match; a wired point missing from the monitoring rows is
					// skipped.
					DataRow statusRow = monitoringTable.Select($"Address = '{address}'").FirstOrDefault();

					if (statusRow != null)
					{
						status = ISLibFunctions.Get_Dev_Status((string)statusRow["Address"]);
						s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{statusRow["Sub_Controller_Address"]}|{statusRow["Address"]}|{ statusRow["Description"]}|{status}|{reader}";
						SendToACM(s);
					}
				}
			}
			foreach (DataRow row in monitoringTable.Rows)
			{
				if (row != null)
				{
					status = ISLibFunctions.Get_Dev_Status((string)row["Address"]);
					string s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{row["Sub_Controller_Address"]}|{row["Address"]}|{ row["Description"]}|{status}|{string.Empty}";
					SendToACM(s);
				}
			}
		}
		/// <summary>
		/// Handles controller type 26000 on one connection: addresses containing D or R are doors
		/// and readers, and the rest are monitoring points sent afterwards. For D addresses the
		/// device status is remapped and combined with the matching input status; the Dialect
		/// column decides which addresses are sent.
		/// </summary>
		private void GetDoorsAxis()
		{
			DataTable doorsTable = new DataTable();
			DataTable monitoringTable = new DataTable();
			int status = 0;
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						cmd.CommandText = @"select Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Controllers.Dialect from Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 26000 AND (Devices.Address like '%D%' OR Devices.Address like '%R%')";
						p.SelectCommand = cmd;
						p.Fill(doorsTable);
						cmd.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 26000 AND (Devices.Address not like '%D%' AND Devices.Address not like '%R%') ";
						p.SelectCommand = cmd;
						p.Fill(monitoringTable);

						foreach (DataRow row in doorsTable.Rows)
						{
							string subControllerAddress = Convert.ToString(row["Sub_Controller_Address"]);
							string deviceAddress = Convert.ToString(row["Address"]);
							string name = Convert.ToString(row["Description"]);
							status = ISLibFunctions.Get_Dev_Status(deviceAddress);
							string s = null;
							double dialect = Convert.ToDouble(row["Dialect"]);
							string reader = deviceAddress.Replace("R", "D");

							if (deviceAddress.Contains("D"))
							{
								switch (status)
								{
									// Remap: 100 to 0, 101 to 1 and 999 to 9; any other status
									// passes through unchanged.
									case 100: //shunted
										status = 0;
										break;
									case 101: //forced
										status = 1;
										break;
									case 999: //status unknown
										status = 9;
										break;
								}
								// The input shares the door's address with D replaced by I; e.g.
								// door status 101 and input status 1 give 1*10 + 1 = 11.
								status = (ISLibFunctions.Get_Dev_Status(deviceAddress.Replace('D', 'I')) * 10) + status;
							}

							// Dialect 0 sends only addresses ending in 1, dialect 1 also sends
							// those ending in R2, and any other dialect sends every address.
							if (dialect == 0) // Axis 1100, Status in the format shunted/forced
							{
								if (deviceAddress.EndsWith("1"))
								{
									s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subControllerAddress}|{deviceAddress}|{name}|{status}|{reader}";
								}
							}
							else if (dialect == 1) // Axis 1100 INET / Hercules
							{
								if (deviceAddress.EndsWith("1"))
								{
									s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subControllerAddress}|{deviceAddress}|{name}|{status}|{reader}";
								}
								else if (deviceAddress.EndsWith("R2"))
								{
									// The R2 reader is reported with the first door's address,
									// e.g. "...R2" becomes "...D2" and then "...D1".
									reader = reader.Replace("D2", "D1");
									s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subControllerAddress}|{deviceAddress}|{name}|{status}|{reader}";
								}
							}
							else // Axis 1502
							{
								s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subControllerAddress}|{deviceAddress}|{name}|{status}|{reader}";
							}

							if (!string.IsNullOrEmpty(s))
							{
								SendToACM(s);
							}
						}
						foreach (DataRow row in monitoringTable.Rows)
						{
							if (row != null)
							{
								status = ISLibFunctions.Get_Dev_Status(Convert.ToString(row["Address"]));
								string s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{row["Sub_Controller_Address"]}|{row["Address"]}|{ row["Description"]}|{status}|{string.Empty}";
								SendToACM(s);
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// Same reader and linked-point logic as GetDoorsDorvevia for controller type 19000, but
		/// uses Convert.ToInt32 for the subcontroller columns and has no separate pass over all
		/// monitoring points.
		/// </summary>
		private void GetDoorsHID()
		{
			int status = 0;
			DataSet doorsDS = new DataSet();
			DataSet monitoringDS = new DataSet();
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);

						cmd.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status,Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address, Controllers.Address as ControllerAddress, Devices.Reader_Settings
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 19000 AND Devices.Device_Type like '%Reader' ";
						p.SelectCommand = cmd;
						p.Fill(doorsDS);
						cmd.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 19000 AND Devices.Device_Type not like '%Reader' ";
						p.SelectCommand = cmd;
						p.Fill(monitoringDS);
					}
				}
			}
			foreach (DataRow row in doorsDS.Tables[0].Rows)
			{
				List<string> monitoringAddresses = new List<string>();
				string subAddress = Convert.ToString(row["Sub_Controller_Address"]);
				string socialID = Convert.ToString(row["Address"]);
				string name = Convert.ToString(row["Description"]);
				string s = null;
				string reader = socialID.Replace("R", "D");
				string contact = string.Empty;
				string strike = string.Empty;
				int contactSub = Convert.ToInt32(row["Door_Contact_Sub_Controller"]);
				int strikeSub = Convert.ToInt32(row["Door_Strike_Sub_Controller"]);
				int rexSub = Convert.ToInt32(row["REX1_Sub_Controller"]);
				int rexSub2 = Convert.ToInt32(row["REX2_Sub_Controller"]);

				status = 0;
				if (contactSub >= 0)
				{
					contact = $"{row["ControllerAddress"]}.{row["Door_Contact_Sub_Controller"]}.I{row["Door_Contact_Address"]}";
					monitoringAddresses.Add(contact);
					status = ISLibFunctions.Get_Dev_Status(contact) * 10;
				}

				if (strikeSub >= 0)
				{
					strike = $"{row["ControllerAddress"]}.{row["Door_Strike_Sub_Controller"]}.O{row["Door_Strike_Address"]}";
					monitoringAddresses.Add(strike);
					status += ISLibFunctions.Get_Dev_Status(strike);
				}

				if (rexSub >= 0)
				{
					monitoringAddresses.Add($"{row["ControllerAddress"]}.{row["REX1_Sub_Controller"]}.I{row["REX1_Address"]}");
				}

				if (rexSub2 >= 0)
				{
					monitoringAddresses.Add($"{row["ControllerAddress"]}.{row["REX2_Sub_Controller"]}.I{row["REX2_Address"]}");
				}

				s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{reader}|{name}|{status}|{reader}";
				SendToACM(s);
				s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{socialID}|{name}|{status}|{reader}";
				SendToACM(s);

				foreach (string address in monitoringAddresses)
				{
					DataRow statusRow = monitoringDS.Tables[0].Select($"Address = '{address}'").FirstOrDefault();

					if (statusRow != null)
					{
						status = ISLibFunctions.Get_Dev_Status((string)statusRow["Address"]);
						s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{statusRow["Sub_Controller_Address"]}|{statusRow["Address"]}|{ statusRow["Description"]}|{status}|{reader}";
						SendToACM(s);
					}
				}
			}
		}
		/// <summary>
		/// Handles controller type 28000; status stays 0 in every record. Each subcontroller's door
		/// is addressed as the subcontroller plus ".D1", e.g. "1.2" gives "1.2.D1", and reader
		/// records carry an extra trailing field of 28000.
		/// </summary>
		public void GetDoorsASSA()
		{
			int status = 0;
			DataTable doorsDS = new DataTable();
			DataTable monitoringDS = new DataTable();
			using (DbConnection cn = DbFactory.CreateConnection())
			{
				using (DbCommand cmd = DbFactory.CreateCommand())
				{
					using (DbDataAdapter p = DbFactory.CreateDataAdapter())
					{
						cn.ConnectionString = AccessControlDB;
						cmd.Connection = cn;
						cn.Open();
						SetAppRole(cmd);
						cmd.CommandText = @"select Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status from Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 28000 AND devices.address LIKE '%.R%'";
						p.SelectCommand = cmd;
						p.Fill(doorsDS);
						cmd.CommandText = @"select Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status from Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 28000 AND devices.address NOT LIKE '%.R%'";
						// The adapter's SelectCommand is still the same command object, so it runs
						// the new CommandText.
						p.Fill(monitoringDS);
						foreach (DataRow row in doorsDS.Rows)
						{
							string subAddress = Convert.ToString(row["Sub_Controller_Address"]);
							string socialID = Convert.ToString(row["Address"]);
							string name = Convert.ToString(row["Description"]);
							string monitoringExit = subAddress + ".D1";
							string s = null;
							s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{monitoringExit}|{name}|{status}|{monitoringExit}|28000";
							SendToACM(s);
							s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{socialID}|{name}|{status}|{monitoringExit}|28000";
							SendToACM(s);
						}
						foreach (DataRow row in monitoringDS.Rows)
						{
							string subAddress = Convert.ToString(row["Sub_Controller_Address"]);
							string socialID = Convert.ToString(row["Address"]);
							string name = Convert.ToString(row["Description"]);
							string monitoringExit = subAddress + ".D1";
							string s = null;
							if (socialID.Contains("D"))
							{
								// D addresses are reported with O instead, e.g. "1.2.D1" becomes
								// "1.2.O1".
								socialID = socialID.Replace("D", "O");
							}
							s = $"{"RR003"}|{DateTime.Now.ToString(ACM_DATE_TIME_STRING)}|{subAddress}|{socialID}|{name}|{status}|{monitoringExit}";
							SendToACM(s);
						}
					}
				}
			}
		}
		/// <summary>
		/// End marker for RC002, sent after the four door queries.
		/// </summary>
		private void FinishGetDoors()
		{
			string s = string.Format("{0}|{1}|||", "RR103", DateTime.Now.ToString(ACM_DATE_TIME_STRING));
			SendToACM(s);
		}
		/// <summary>
		/// Overwrites cmd.CommandText and executes it, so callers invoke it after opening the
		/// connection and before setting their own query; without the SqlServer setting or with
		/// SqlAppRole at 0 it does nothing.
		/// </summary>
		protected void SetAppRole(DbCommand cmd)
		{
			// should only be accessed by DatabaseType.SqlServer
			if (SqlAppRole != 0 && DBType == DatabaseType.SqlServer)
			{
				try
				{
					cmd.CommandText = $"EXEC sp_setapprole '{DBAppUsername}', '{DBAppPassword}'";
					cmd.ExecuteNonQuery();
				}
				catch (Exception ex)
				{
					var msg = ex.Message;
				}
			}
		}
        #endregion
    }
}
