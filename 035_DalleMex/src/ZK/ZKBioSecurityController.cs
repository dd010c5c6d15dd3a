/*
 * Drives a door-access server over its HTTP API. A self-rearming heartbeat timer tracks whether
 * the server answers, and when it comes back online it catches up missed events, refreshes door
 * states and starts a second timer that polls real-time transactions. Commands queued by the base
 * class are drained one at a time by ProcessQueues and dispatched in ProcessSingleCommand to
 * methods that synchronise schedules, holidays, access levels and personnel: each lists what the
 * server holds page by page, posts adds or edits, and deletes leftovers. ZKLocks, keyed by door
 * id, is the shared map that links event serial numbers and reader addresses back to doors.
 * Outcomes reach the rest of the program as events passed to RaiseEvent.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Threading;
using System.Web;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;

namespace DalleMex.ZK
{
	/// <summary>
	/// Controller for one server at Address:Port. Its two timers are one-shot and are re-armed at
	/// the end of their own callbacks, so the next run of a timer starts only after the previous
	/// run of that timer has finished.
	/// </summary>
	internal class ZKBioSecurityController : UBaseWebAccessController
	{
		// Max number of SystemDateTime requests that can miss before the controller is considered to be offline
		internal static readonly int MAX_MISSED_HEARTBEATS = 3;

		// Determines how many records are retrieved per request
		internal static readonly int PAGE_SIZE = 1;

		// Determines how long the door will remain open (in seconds)
		internal static readonly int DOOR_OPEN_INTERVAL = 8;

		// The number of ms between requests for new events
		internal static readonly int EVENT_POLL_INTERVAL = 3000;
		internal ManualResetEvent GetTimeRequested { get; } = new ManualResetEvent(false);
		/// <summary>
		/// Read only by BaseUri, where true selects https and false selects http.
		/// </summary>
		internal bool UseSsl { get; set; }
		internal bool SSL { get; set; }
		/// <summary>
		/// Count of consecutive failed heartbeats. Each non-empty heartbeat reply in
		/// GetSystemDateTime resets it to 0, and HeartbeatMissed increments it.
		/// </summary>
		protected int MissedHeartbeats { get; set; }
		/// <summary>
		/// One-shot timer for PollForEvents. It is created stopped, started when a heartbeat brings
		/// the controller online, stopped when HeartbeatMissed takes it offline, and re-armed by
		/// PollForEvents after each run.
		/// </summary>
		protected Timer RealtimeEventPollTimer;
		/// <summary>
		/// Latest eventTime seen across all doors by ProcessZKEvent. It only moves forward and
		/// stays at MinValue until the first record is processed.
		/// </summary>
		internal DateTime LastRetrievedEvent { get; set; } = DateTime.MinValue;
		/// <summary>
		/// One-shot heartbeat timer for GetSystemDateTime. It first fires EVENT_POLL_INTERVAL ms
		/// after construction and is re-armed after every run, successful or not.
		/// </summary>
		protected Timer GetSystemTimeTimer;

		protected string BaseUri
		{
			get
			{
				string protocol = UseSsl ? "https://" : "http://";
				return $"{protocol}{Address}:{Port}";
			}
		}

		/// <summary>
		/// Sent as the access_token query parameter on every request URL; it starts empty.
		/// </summary>
		internal string AccessToken { get; set; } = string.Empty;
		/// <summary>
		/// Door id to ZKLockInfo. GetDoorList and GetDoorInfo fill it, and GetDoorStates,
		/// AccessLevels, RetrieveEvents, ProcessZKEvent and PollForEvents read it from timer and
		/// queue threads. The concurrent dictionary allows that shared access.
		/// </summary>
		internal ConcurrentDictionary<string, ZKLockInfo> ZKLocks { get; } = new ConcurrentDictionary<string, ZKLockInfo>();

		/// <summary>
		/// Stores the connection settings and creates both timers. The poll timer starts disabled,
		/// while the heartbeat timer fires once after EVENT_POLL_INTERVAL ms, so heartbeats begin
		/// with the constructor and do not wait for Connect.
		/// </summary>
		public ZKBioSecurityController(uint controllerID, string ipAddress, int port, bool ssl)
		{
			ControllerID = controllerID;
			Address = ipAddress;
			Port = port;
			SSL = false;

			RealtimeEventPollTimer = new Timer(PollForEvents, null, Timeout.Infinite, Timeout.Infinite);
			GetSystemTimeTimer = new Timer(GetSystemDateTime, null, EVENT_POLL_INTERVAL, Timeout.Infinite);
		}

		/// <summary>
		/// Does nothing here: Connected is driven by heartbeat results in GetSystemDateTime and
		/// HeartbeatMissed.
		/// </summary>
		public override void Connect()
		{
		}

		/// <summary>
		/// Stops both timers, then reports the controller offline and clears Connected. A failure
		/// while stopping the timers is only logged, so the offline message is still sent.
		/// </summary>
		public override void Disconnect()
		{
			try
			{
				RealtimeEventPollTimer.Change(Timeout.Infinite, Timeout.Infinite);
				GetSystemTimeTimer.Change(Timeout.Infinite, Timeout.Infinite);
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}

			ControllerOfflineMessage();
			Connected = false;
			return;
		}

		/// <summary>
		/// GetDoorList must run first because GetDoorStates reports only doors already in ZKLocks.
		/// On an empty map it would raise no door events at all.
		/// </summary>
		internal void CompleteStartup()
		{
			ConsoleLogger.Debug($"Attempting to complete startup for controller {ControllerID}...");

			GetDoorList();
			GetDoorStates();
			Connect();
		}

		/// <summary>
		/// Always returns false.
		/// </summary>
		public override bool NeedsProcessQueue()
		{
			return false;
		}

		/// <summary>
		/// Drains _commandQueue serially while ProcessingCommands is set. If WaitOne(1) returns
		/// true, another call is already draining, so this call returns at once. txId ties together
		/// the dequeue, command and timing log lines of one drain. commandType keeps only the last
		/// command processed, so the closing debug line pairs that type with the elapsed time of
		/// the whole drain.
		/// </summary>
		public override void ProcessQueues()
		{
			Stopwatch sw = new Stopwatch();
			var txId = Guid.NewGuid();
			sw.Start();
			var commandType = string.Empty;

			if (_commandQueue.Count > 0 && Connected && !ProcessingCommands.WaitOne(1))
			{
				try
				{
					ProcessingCommands.Set();

					// Connected is checked again on every pass, so a controller that goes offline
					// mid-drain leaves the remaining commands queued for a later call.
					while (_commandQueue.Count > 0 && Connected)
					{
						UCommand cmd = null;
						// TryDequeue fails if the queue emptied after the Count check, and the
						// loop then ends.
						if (!_commandQueue.TryDequeue(out cmd))
						{
							break;
						}

						Logger.Info($"Controller {ControllerID} - Command Dequeued - CommandQueue Count : {_commandQueue.Count} - GUID : {txId}");
						commandType = cmd.CommandType.ToString();
						Logger.Info($"Controller {ControllerID} - {commandType} - GUID : {txId}");
						ProcessSingleCommand(cmd);
					}
				}
				catch (Exception e)
				{
					Logger.Error(e, $"Controller : {ControllerID} - ProcessQueues()\n");
				}
				finally
				{
					// The flag is reset in finally, so an exception in a command does not leave it
					// set and block every later drain.
					ProcessingCommands.Reset();
					sw.Stop();

					// commandType is still empty when nothing was dequeued, and then no timing
					// line is written.
					if (commandType != string.Empty)
						Logger.Debug($"Controller {ControllerID} - {commandType} - Elapsed Time:{sw.ElapsedMilliseconds} - GUID : {txId}");
				}
			}

			return;
		}

		/// <summary>
		/// Maps each command type to a handler, casting the needed entries out of cmd.Parameters. A
		/// missing key or wrong type throws, and the exception is logged with the command type.
		/// Types with no case are ignored. Both add/modify and delete of time schedules call
		/// AddOrModifyTimeschedule, which removes from the server any schedule absent from the list
		/// it receives.
		/// </summary>
		protected override void ProcessSingleCommand(UCommand cmd)
		{
			try
			{
				switch (cmd.CommandType)
				{
					case UCommandType.GetDoorsConfig:
						{
							var doors = (List<AccessPoint>)cmd.Parameters["doorConfig"];
							var inputs = (List<Input>)cmd.Parameters["inputs"];
							var outputs = (List<Output>)cmd.Parameters["outputs"];
							var readers = (List<Reader>)cmd.Parameters["readers"];
							var subcontrollers = (List<SubController>)cmd.Parameters["subControllers"];
							DownloadHardware(inputs, outputs, readers, doors, subcontrollers);
							break;
						}

					case UCommandType.AddModifyTimeschedule:
					case UCommandType.DeleteTimeschedule:
						{
							var timeSchedules = (List<TimeSchedule>)cmd.Parameters["schedules"];
							AddOrModifyTimeschedule(timeSchedules);
							break;
						}

					case UCommandType.AddModifyHoliday:
						{
							var holidays = (List<Holiday>)cmd.Parameters["holidays"];
							AddOrModifyHoliday(holidays);
							break;
						}
					// Mobile credential adds and personnel adds share AddOrModifyUsers. Only the
					// personnel case passes true, which makes that method raise its completion
					// event.
					case UCommandType.AddMobileCredential:
						{
							AddOrModifyUsers((List<Personnel>)cmd.Parameters["users"], false);
							break;
						}
					case UCommandType.AddPersonnel:
						{
							AddOrModifyUsers((List<Personnel>)cmd.Parameters["users"], true);
							break;
						}

					case UCommandType.AccessLevelConfigChanged:
						{
							// as yields null for a wrong type instead of throwing. AccessLevels
							// then fails when it loops over the list, and raises its failure code.
							AccessLevels(cmd.Parameters["accessLevels"] as List<AccessLevel>);
							break;
						}
					case UCommandType.AddCardFormat:
						{
							var cardFormats = (List<CardFormat>)cmd.Parameters["cardFormats"];
							break;
						}

					case UCommandType.DeletePersonnel:
						{
							var personnel = (List<Personnel>)cmd.Parameters["personnel"];
							RemoveUser(personnel);
							break;
						}

					case UCommandType.ChangeDoorMode:
						{
							var doorChanges = cmd.Parameters;
							var id = (string)doorChanges["doorId"];
							// ReaderMode.Open opens the door; every other mode closes it (see
							// ChangeDoorMode).
							var readerMode = (ReaderMode)doorChanges["ReaderMode"];
							ChangeDoorMode(id, readerMode);
							break;
						}
				}
			}
			catch (Exception e)
			{
				Logger.Error(e, $"Controller {ControllerID} : ProcessSingleCommand() - Command:{cmd.CommandType}");
			}
		}

		/// <summary>
		/// Open sends remoteOpenById with DOOR_OPEN_INTERVAL, so the door stays open 8 seconds; any
		/// other mode sends remoteCloseById. Both POSTs have an empty body, the reply is not
		/// inspected, and exceptions are only logged, so a failed change raises no event.
		/// </summary>
		protected void ChangeDoorMode(string doorId, ReaderMode readerMode)
		{
			try
			{
				if (readerMode == ReaderMode.Open)
				{
					// API: /api/door/remoteOpenById
					string url = $"{BaseUri}/api/door/remoteOpenById?doorId={doorId}&interval={DOOR_OPEN_INTERVAL}&access_token={AccessToken}";
					// ChilkatHttpPostJson catches its own connection errors and returns an empty
					// string, so a failed request does not reach the catch block below.
					var result = ChilkatHttpPostJson("ChangeDoorMode()", url, string.Empty, 10, 10);
				}
				else
				{
					string url = $"{BaseUri}/api/door/remoteCloseById?doorId={doorId}&access_token={AccessToken}";
					var result = ChilkatHttpPostJson("ChangeDoorMode()", url, string.Empty, 10, 10);
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
		}

		/// <summary>
		/// Heartbeat run by GetSystemTimeTimer; any non-empty reply to the GET counts as alive.
		/// Each success raises a controller event. On the offline-to-online transition it first
		/// catches up events from each lock's LastEventTime, refreshes door states, reports online,
		/// sets Connected and starts the event poll timer. Every success resets MissedHeartbeats
		/// and re-reads door states with sendOnlineMessage true, so locks that came online are
		/// reported.
		/// </summary>
		protected void GetSystemDateTime(Object placeholder)
		{
			try
			{
				string url = $"{BaseUri}/api/person/getLargestPin?access_token={AccessToken}";
				int status = -1;
				// ChilkatHttpGet throws a WebException on connection failures, and the catch below
				// counts that as a miss. An HTTP error that returns an empty body takes the else
				// branch instead.
				string data = ChilkatHttpGet("GetDoorList()", url, 10, 10, out status);

				if (!string.IsNullOrEmpty(data))
				{
					UEventArgs evt = new UEventArgs();
					evt.ControllerID = ControllerID;
					evt.Source = EventSource.Controller;
					evt.EventTime = DateTime.Now;
					evt.EventCode = "SE100";
					RaiseEvent(evt);

					if (!Connected)
					{
						// Runs before Connected is set and before the poll timer is started, so
						// the backlog is processed before real-time polling begins.
						RetrieveEvents();
						GetDoorStates();
						ControllerOnlineMessage();
						Connected = true;
						RealtimeEventPollTimer.Change(EVENT_POLL_INTERVAL, Timeout.Infinite);
					}
					MissedHeartbeats = 0;
					// Runs on every successful heartbeat, so each interval also raises one status
					// event per known door.
					GetDoorStates(true);
				}
				else
				{
					HeartbeatMissed();
				}
			}
			catch (Exception e)
			{
				// An exception also counts as a miss and can take the controller offline in the
				// same way as an empty reply.
				HeartbeatMissed();
				Logger.Error(e);
			}
			finally
			{
				// Re-armed in finally so heartbeats continue through failures; only a later
				// successful heartbeat brings the controller back online.
				GetSystemTimeTimer.Change(EVENT_POLL_INTERVAL, Timeout.Infinite);
			}
		}

		/// <summary>
		/// Counts one miss and, once the limit is passed while connected, stops event polling and
		/// reports the controller offline. The heartbeat timer itself keeps running, so recovery is
		/// detected by GetSystemDateTime.
		/// </summary>
		private void HeartbeatMissed()
		{
			MissedHeartbeats++;
			// Because of the strict ">", it takes four consecutive misses in a row
			// (MAX_MISSED_HEARTBEATS + 1) before going offline. At EVENT_POLL_INTERVAL
			// (3000 ms) plus request time, that is roughly 12 s or more.
			if (MissedHeartbeats > MAX_MISSED_HEARTBEATS && Connected)
			{
				Connected = false;
				RealtimeEventPollTimer.Change(Timeout.Infinite, Timeout.Infinite);
				ControllerOfflineMessage();
			}
		}

		/// <summary>
		/// Works in two paged passes. First, door/list creates or updates a ZKLocks entry for each
		/// door id with its device id. Then device/accList copies serial number, name and type onto
		/// the lock whose DeviceID matches each device. Existing entries keep their LastEventTime
		/// and online state, so calling this again only refreshes device data. An exception
		/// anywhere is logged and leaves ZKLocks partly filled.
		/// </summary>
		protected void GetDoorList()
		{
			bool paginationRequired = true;
			int pageNumber = 1;
			try
			{
				do
				{
					string url = $"{BaseUri}/api/door/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}";
					ConsoleLogger.Debug("Attempting to retrieve door list... [" + $"{BaseUri}/api/door/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}" + "]");
					int status = -1;
					string data = ChilkatHttpGet("GetDoorList()", url, 10, 10, out status);
					ConsoleLogger.Debug("Response String : " + data);

					// An empty reply ends the door pass. A 500 status also logs a hint to check
					// the password.
					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var doorJson = response["data"] as Newtonsoft.Json.Linq.JArray;
						foreach (var door in doorJson)
						{
							ZKLockInfo lockInfo = null;
							var doorId = door["id"].ToString();
							var doorName = door["name"].ToString();
							var deviceId = door["deviceId"].ToString();
							// New doors start with LastEventTime at MinValue. Known doors only get
							// their DeviceID refreshed, so their event position survives a reload.
							if (!ZKLocks.ContainsKey(doorId))
							{
								lockInfo = new ZKLockInfo();
								lockInfo.ControllerID = ControllerID;
								lockInfo.DoorID = doorId;
								lockInfo.DeviceID = deviceId;
								lockInfo.LastEventTime = DateTime.MinValue; // This will ensure that the LastEventTime is immediately updated when the event list is retrieved
								ZKLocks.TryAdd(doorId, lockInfo);
							}
							else
							{
								if (ZKLocks.TryGetValue(doorId, out lockInfo))
								{
									lockInfo.DeviceID = deviceId;
								}
							}
						}

						// A page shorter than PAGE_SIZE is the last one. With PAGE_SIZE 1, each
						// door costs one request and the loop ends on an empty page: three doors
						// take four requests (pages 1 to 3 hold one door each, page 4 holds none).
						if (doorJson.Count() < PAGE_SIZE)
						{
							// We've got all of the doors
							paginationRequired = false;
						}
						pageNumber++;
					}
					else
					{
						Logger.Warn($"GetDoorList() - Controller [{ControllerID}] - could not retrieve door list");
						if (status == 500)
						{
							Logger.Warn($"GetDoorList() - [Controller [{ControllerID}] - Check the password");
						}

						paginationRequired = false;
					}
				}
				while (paginationRequired);

				pageNumber = 1;
				paginationRequired = true;
				// Counts consecutive empty replies in the device pass and is reset by any
				// non-empty reply. The same page is requested again after each failure. The fifth
				// empty reply in a row ends the pass, because failCount is then 4, which is
				// greater than 3.
				var failCount = 0;

				// Now get the reader IDs for each of the doors
				// GET /device/accList - Get Entry Readers
				do
				{

					string url = $"{BaseUri}/api/device/accList?pageNo={pageNumber}&pageSize=100&access_token={AccessToken}";
					int status = -1;
					string data = ChilkatHttpGet("GetDoorList()", url, 10, 10, out status);
					if (!string.IsNullOrEmpty(data))
					{
						failCount = 0;
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var deviceJson = response["data"] as Newtonsoft.Json.Linq.JArray;
						foreach (var device in deviceJson)
						{
							var deviceId = device["id"].ToString();
							var serialNumber = device["sn"].ToString();
							var lockName = device["name"].ToString();
							var zkType = device["type"].ToString();
							// This is a linear search over all locks for each device. A device
							// with no door entry is skipped, and if several doors share a device
							// only the first match is updated.
							ZKLockInfo lockInfo = ZKLocks.Values.FirstOrDefault(z => z.DeviceID.Equals(deviceId));

							if (lockInfo != null)
							{
								lockInfo.SerialNumber = serialNumber;
								lockInfo.LockName = lockName;
								lockInfo.ZKType = zkType;
							}
						}

						// The pass ends on a page shorter than PAGE_SIZE, which with PAGE_SIZE 1
						// means an empty page, or on the failure limit above.
						if (deviceJson.Count() < PAGE_SIZE)
						{
							// We've got all of the devices
							paginationRequired = false;
						}
						pageNumber++;
					}
					else
					{
						if (failCount > 3)
						{
							break;
						}
						failCount++;
					}
				}
				while (paginationRequired);
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
		}

		/// <summary>
		/// Refreshes one door. It reads the door, creates or updates its ZKLocks entry, and
		/// searches device pages for a device whose id equals lockId to fill serial, name and type.
		/// It then reads that door's state and raises the same status event that GetDoorStates
		/// raises. Any empty or unparseable reply throws, is logged, and no event is raised.
		/// </summary>
		protected void GetDoorInfo(string lockId)
		{
			try
			{
				ZKLockInfo lockInfo = null;
				string url = $"{BaseUri}/api/door/get?id={lockId}&access_token={AccessToken}";
				int status = -1;
				string data = ChilkatHttpGet("GetDoorList()", url, 10, 10, out status);

				var response = Newtonsoft.Json.Linq.JObject.Parse(data);
				var door = response["data"];
				var doorId = response["id"].ToString();
				var doorName = response["name"].ToString();
				var deviceId = response["deviceId"].ToString();
				if (!ZKLocks.ContainsKey(doorId))
				{
					lockInfo = new ZKLockInfo();
					lockInfo.ControllerID = ControllerID;
					lockInfo.DoorID = doorId;
					lockInfo.DeviceID = deviceId;
					lockInfo.LastEventTime = DateTime.MinValue; // This will ensure that the LastEventTime is immediately updated when the event list is retrieved
					ZKLocks.TryAdd(doorId, lockInfo);
				}
				else
				{
					if (ZKLocks.TryGetValue(doorId, out lockInfo))
					{
						lockInfo.DeviceID = deviceId;
					}
				}

				bool paginationRequired = true;
				int pageNumber = 1;

				// Now get the reader IDs for each of the doors
				// GET /device/accList - Get Entry Readers
				do
				{
					string addDataUrl = $"{BaseUri}/api/device/accList?pageNo={pageNumber}&pageSize=100&access_token={AccessToken}";
					int status2 = -1;
					string data2 = ChilkatHttpGet("GetDoorList()", addDataUrl, 10, 10, out status2);

					// An empty reply ends the paging.
					if (!string.IsNullOrEmpty(data2))
					{
						var secondResponse = Newtonsoft.Json.Linq.JObject.Parse(data2);
						var deviceJson = secondResponse["data"] as Newtonsoft.Json.Linq.JArray;

						// Compares each device id with lockId, the value passed in. The page loop
						// stops at the first page that contains a match.
						var deviceFound = deviceJson.FirstOrDefault(z => z["id"].ToString().Equals(lockId));
						if (deviceFound != null)
						{
							var deviceId2 = deviceFound["id"].ToString();
							var serialNumber = deviceFound["sn"].ToString();
							var lockName = deviceFound["name"].ToString();
							var zkType = deviceFound["type"].ToString();
							lockInfo.SerialNumber = serialNumber;
							lockInfo.LockName = lockName;
							lockInfo.ZKType = zkType;
							paginationRequired = false;
						}

						if (deviceJson.Count() < PAGE_SIZE)
						{
							// We've got all of the devices
							paginationRequired = false;
						}
						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);

				// The state read is a separate request after the device search. It raises the
				// status event whether or not a device was found.
				string updatedUrl = $"{BaseUri}/api/door/doorStateById?doorId={lockId}&access_token={AccessToken}";
				int status3 = -1;
				string newData = ChilkatHttpGet("GetDoorList()", updatedUrl, 10, 10, out status3);
				var lastResponse = Newtonsoft.Json.Linq.JObject.Parse(newData);
				var updatedDoorId = lastResponse["id"].ToString();
				var connectedStatus = lastResponse["connect"].ToString();
				var sensorStatus = lastResponse["sensor"].ToString();
				var relayStatus = lastResponse["relay"].ToString();

				// A non-numeric sensor value throws here, and the whole refresh ends in the log
				// without an event. For example, sensor "2" becomes DoorStatus 1, and "0" stays 0.
				var doorStatus = int.Parse(sensorStatus);
				if (doorStatus > 0)
				{ // ZK are weird - their status codes count from 1 instead of 0
					doorStatus = doorStatus - 1;
				}

				UCommon.UEventArgs deviceevt = new UCommon.UEventArgs();
				deviceevt.ControllerID = ControllerID;
				deviceevt.SubControllerID = lockInfo.SubcontrollerAddress;
				deviceevt.Source = UCommon.EventSource.Device;
				deviceevt.EventCode = "SE099";
				deviceevt.DeviceUnid = lockInfo.DoorID;
				deviceevt.ExtraData.Add("serialNumber", lockInfo.SerialNumber);
				deviceevt.ExtraData.Add("Description", lockInfo.LockName);
				deviceevt.ExtraData.Add("OnlineStatus", connectedStatus);
				deviceevt.ExtraData.Add("LockState", relayStatus);
				deviceevt.ExtraData.Add("DoorStatus", doorStatus.ToString());
				deviceevt.IPAddress = Address;
				RaiseEvent(deviceevt);
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
		}

		/// <summary>
		/// Reads allDoorState in one request and raises one status event for each door already in
		/// ZKLocks; doors missing from the map are skipped. When sendOnlineMessage is true, a lock
		/// that changes from offline to online also raises a separate online event. LockOnline is
		/// stored on every call, so that online event fires once per transition.
		/// </summary>
		protected void GetDoorStates(bool sendOnlineMessage = false)
		{
			int pageNumber = 1;
			try
			{
				// Then get states of the actual doors
				string url = $"{BaseUri}/api/door/allDoorState?access_token={AccessToken}";
				int status = -1;
				string data = ChilkatHttpGet("GetDoorList()", url, 10, 10, out status);

				if (!string.IsNullOrEmpty(data))
				{
					var response = Newtonsoft.Json.Linq.JObject.Parse(data);
					var doors = response["data"] as Newtonsoft.Json.Linq.JArray;
					foreach (var door in doors)
					{
						var doorId = door["id"].ToString();
						var connectedStatus = door["connect"].ToString();
						var sensorStatus = door["sensor"].ToString();
						var relayStatus = door["relay"].ToString();
						ZKLockInfo lockInfo = null;
						var doorStatus = int.Parse(sensorStatus);
						if (doorStatus > 0)
						{ // ZK are weird - their status codes count from 1 instead of 0
							doorStatus = doorStatus - 1;
						}

						// Only the exact string "1" counts as online; any other value is offline.
						var lockOnline = connectedStatus.Equals("1") ? true : false;

						if (ZKLocks.TryGetValue(doorId, out lockInfo))
						{
							UCommon.UEventArgs deviceevt = new UCommon.UEventArgs();
							deviceevt.ControllerID = ControllerID;
							deviceevt.SubControllerID = lockInfo.SubcontrollerAddress;
							deviceevt.Source = UCommon.EventSource.Device;
							deviceevt.EventCode = "SE099";
							deviceevt.DeviceUnid = lockInfo.DoorID;
							deviceevt.ExtraData.Add("serialNumber", lockInfo.SerialNumber);
							deviceevt.ExtraData.Add("Description", lockInfo.LockName);
							deviceevt.ExtraData.Add("OnlineStatus", connectedStatus);
							deviceevt.ExtraData.Add("LockState", relayStatus);
							deviceevt.ExtraData.Add("DoorStatus", doorStatus.ToString());
							deviceevt.IPAddress = Address;
							RaiseEvent(deviceevt);

							// Compares with the stored state before it is overwritten below. Calls
							// without sendOnlineMessage, at startup and on reconnect, still store
							// the state, so the next heartbeat raises no online event for locks
							// already seen as online.
							if (!lockInfo.LockOnline && lockOnline && sendOnlineMessage)
							{
								UCommon.UEventArgs onlineevt = new UCommon.UEventArgs();
								onlineevt.ControllerID = ControllerID;
								onlineevt.SubControllerID = lockInfo.SubcontrollerAddress;
								onlineevt.Source = UCommon.EventSource.Device;
								onlineevt.EventCode = "DO199";
								onlineevt.DeviceUnid = lockInfo.DoorID;
								onlineevt.IPAddress = Address;
								RaiseEvent(onlineevt);
							}
							lockInfo.LockOnline = lockOnline;
						}
					}
					var totalCount = doors.Count();
					var totalPages = PAGE_SIZE;
					pageNumber++;
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
		}

		/// <summary>
		/// Raises one controller event stamped with the current time.
		/// </summary>
		protected void DownloadHardware(List<Input> inputs,
										List<Output> outputs,
										List<Reader> readers,
										List<AccessPoint> doors,
										List<SubController> subcontrollers)
		{
			UCommon.UEventArgs retEvent = new UCommon.UEventArgs();
			retEvent.ControllerID = ControllerID;
			retEvent.SubControllerID = 0;
			retEvent.Source = UCommon.EventSource.Controller;
			retEvent.EventCode = "SE060";
			retEvent.EventTime = DateTime.Now;

			RaiseEvent(retEvent);
		}

		/// <summary>
		/// Synchronises access levels. It finds the default area (the first area whose parentCode
		/// is null) and lists existing access-level names and schedule names. For each acl and each
		/// distinct schedule key in TimeAndDoors, it creates the level if it is absent, always
		/// edits it, and marks it as kept. Names left over are then deleted on the server. The
		/// success code is replaced by the failure code if anything throws, and the event is raised
		/// either way.
		/// </summary>
		protected override void AccessLevels(List<AccessLevel> acls)
		{
			UCommon.UEventArgs evt = new UCommon.UEventArgs();
			evt.ControllerID = ControllerID;
			evt.SubControllerID = 0;
			evt.EventCode = "SE068";
			evt.EventTime = DateTime.Now;
			evt.Source = UCommon.EventSource.Controller;
			// Stays empty when no root area is found, and is then sent as an empty authAreaName.
			string defaultArea = string.Empty;
			var existingAcls = new List<string>();
			var existingSchedules = new List<string>();

			try
			{
				var paginationRequired = true;
				var pageNumber = 1;
				do
				{
					// Get default area name
					string url = $"{BaseUri}/api/PersArea/area/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}";
					int status = -1;
					string data = ChilkatHttpGet("AccessLevels() - get default area", url, 10, 10, out status);

					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var areaJson = response["data"] as Newtonsoft.Json.Linq.JArray;
						foreach (var area in areaJson)
						{
							if (area["parentCode"].Type == Newtonsoft.Json.Linq.JTokenType.Null)
							{
								defaultArea = area["name"].ToString();
								break;
							}
						}

						// Paging stops early once the default area is found, so later area pages
						// are not read.
						if (areaJson.Count() < PAGE_SIZE || !string.IsNullOrEmpty(defaultArea))
						{
							// We've got all of the areas, or we found the default area
							paginationRequired = false;
						}
						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);

				paginationRequired = true;
				pageNumber = 1;
				do
				{
					// Get list of existing acls
					string url = $"{BaseUri}/api/accLevel/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}";
					int status = -1;
					string data = ChilkatHttpGet("AccessLevels() - get existing acls", url, 10, 10, out status);

					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var aclsJson = response["data"] as Newtonsoft.Json.Linq.JArray;
						foreach (var acl in aclsJson)
						{
							var name = acl["name"].ToString();
							existingAcls.Add(name);
						}

						if (aclsJson.Count() < PAGE_SIZE)
						{
							// We've got all of the access levels
							paginationRequired = false;
						}

						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);

				paginationRequired = true;
				pageNumber = 1;
				do
				{
					// Get list of existing schedules
					string url = $"{BaseUri}/api/timezone/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}";
					int status = -1;
					string data = ChilkatHttpGet("AccessLevels() - get existing schedules", url, 10, 10, out status);

					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var schedulesJson = response["data"] as Newtonsoft.Json.Linq.JArray;

						foreach (var schedule in schedulesJson)
						{
							existingSchedules.Add(schedule["name"].ToString());
						}

						if (schedulesJson.Count() < PAGE_SIZE)
						{
							// We've got all of the schedules
							paginationRequired = false;
						}
						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);
				// Cycle through each ACL we have and add or modify it to ZK
				foreach (var acl in acls)
				{
					if (acl.TimeAndDoors.Count > 0)
					{
						// TimeAndDoors pairs schedule ids (Key) with reader addresses (Value). The
						// distinct keys are sorted, so the levels for one acl are written in
						// ascending schedule order.
						List<ushort> readerAddress = acl.TimeAndDoors.Select(z => z.Key).Distinct().ToList();
						readerAddress.Sort();
						foreach (ushort timezoneId in readerAddress)
						{
							// Only schedules already on the server, named TimeSchedule plus the id
							// as AddOrModifyTimeschedule names them, get a level. For a schedule
							// not yet on the server, its level is not marked as kept and is
							// deleted below.
							if(existingSchedules.Contains($"TimeSchedule{timezoneId}"))
							{
								// AccessLevelID 5 with schedule 12 gives "ACL 005 TS012".
								// AddOrModifyUsers finds a user's levels by the "ACL 005 " prefix,
								// so both methods must keep this format.
								string aclName = string.Format("ACL {0:d3} TS{1:d3}", acl.AccessLevelID, timezoneId);
								var tdInfo = acl.TimeAndDoors.Where(z => z.Key == timezoneId);
								var lockIds = new List<string>();
								foreach (var tdPair in tdInfo)
								{
									// Looks up the door for each reader address through ZKLocks.
									// Readers with no lock entry are dropped, so lockId can end up
									// empty.
									ZKLockInfo zkLockInfo = ZKLocks.Values.FirstOrDefault(z => z.ReaderAddress.Equals(tdPair.Value));
									if (zkLockInfo != null)
									{
										lockIds.Add(zkLockInfo.DoorID);
									}
								}
								// Comma-joined door ids, for example doors 3 and 7 give "3,7".
								var lockId = string.Join(",", lockIds);

								if (!existingAcls.Contains(aclName))
								{
									var newAccessLevel = new Newtonsoft.Json.Linq.JObject();
									newAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("name", aclName));
									newAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("authAreaName", defaultArea));
									newAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("timeSegName", string.Format("TimeSchedule{0}", timezoneId)));
									newAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("doorIds", lockId));
									string addUrl = $"{BaseUri}/api/accLevel/add?access_token={AccessToken}";
									var result = ChilkatHttpPostJson("AccessLevels()", addUrl, newAccessLevel.ToString(), 10, 10);
								}

								// The edit is sent for new and existing levels alike, so a level's
								// door list and schedule are rewritten on every sync.
								var modifyAccessLevel = new Newtonsoft.Json.Linq.JObject();
								modifyAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("accessLevelName", aclName));
								modifyAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("doorIds", lockId));
								modifyAccessLevel.Add(new Newtonsoft.Json.Linq.JProperty("timezoneName", string.Format("TimeSchedule{0}", timezoneId)));
								string modifyUrl = $"{BaseUri}/api/accLevel/edit?access_token={AccessToken}";
								var result2 = ChilkatHttpPostJson("AccessLevels()", modifyUrl, modifyAccessLevel.ToString(), 10, 10);
								// Removing the name keeps this level out of the delete pass.
								// List.Remove drops only the first occurrence of a name.
								existingAcls.Remove(aclName);
							}
						}
					}
				}

				foreach (var acl in existingAcls)
				{
					// Level names contain spaces (for example "ACL 005 TS012"), so they are
					// URL-encoded before being placed in the query string.
					var encodedAcl = HttpUtility.UrlEncode(acl);
					string deleteUrl = $"{BaseUri}/api/accLevel/delete?names={encodedAcl}&access_token={AccessToken}";
					var deleteResult = ChilkatHttpPostJson("AccessLevels() - delete", deleteUrl, string.Empty, 10, 10);
				}
			}
			catch (Exception e)
			{
				Logger.Error(e, $"Controller [{ControllerID}] - AccessLevels()");
				// The failure code replaces the success code, and the event below is still raised.
				evt.EventCode = "SE069";
			}

			RaiseEvent(evt);
		}

		/// <summary>
		/// Replaces every holiday on the server. It lists and deletes all existing holiday names,
		/// then adds each given holiday in order as hol1, hol2 and so on, with its date range, not
		/// recurring, and its first set holiday group. Between the two phases the server holds no
		/// holidays. An exception partway leaves only the holidays added so far and raises the
		/// failure code.
		/// </summary>
		protected override void AddOrModifyHoliday(List<Holiday> holidays)
		{
			UCommon.UEventArgs evt = new UCommon.UEventArgs();
			evt.ControllerID = ControllerID;
			evt.SubControllerID = 0;
			evt.Source = UCommon.EventSource.Controller;
			evt.EventCode = "SE066";

			try
			{
				// Get list of existing holidays
				var existingHolidays = new List<string>();
				bool paginationRequired = true;

				int pageNumber = 1;
				do
				{
					int status = -1;
					string data = ChilkatHttpGet("AddOrModifyTimeschedule()", $"{BaseUri}/api/holiday/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}", 10, 10, out status);

					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var holidaysJson = response["data"] as Newtonsoft.Json.Linq.JArray;

						foreach (var holiday in holidaysJson)
						{
							var name = holiday["name"].ToString();
							existingHolidays.Add(name);
						}

						if (holidaysJson.Count < PAGE_SIZE)
						{
							// We've got all of the holidays
							paginationRequired = false;
						}

						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);

				foreach (var holiday in existingHolidays)
				{
					// Each name is URL-encoded because it is placed in the request path.
					string holString = HttpUtility.UrlEncode(holiday);
					string deleteUrl = $"{BaseUri}/api/holiday/delete/{holString}?access_token={AccessToken}";
					var deleteResult = ChilkatHttpPostJson("AddOrModifyHoliday() - Delete", deleteUrl, string.Empty, 10, 10);
				}

				// Names come from list position: three holidays become hol1, hol2 and hol3, so
				// reordering the input renames them on the server.
				var index = 1;
				foreach (var h in holidays)
				{
					var timescheduleSettings = new Newtonsoft.Json.Linq.JObject();
					timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("name", string.Format("hol{0}", index)));
					timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("startDate", h.StartDate.ToString("yyyy-MM-dd")));
					timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("endDate", h.StopDate.ToString("yyyy-MM-dd")));
					timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("recurring", "No"));

					// Group 1 wins when several flags are set. With none set, no holidayType
					// property is sent.
					if (h.HolidayGroup1)
					{
						timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("holidayType", 1));
					}
					else if (h.HolidayGroup2)
					{
						timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("holidayType", 2));
					}
					else if (h.HolidayGroup3)
					{
						timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("holidayType", 3));
					}

					// Add new holiday
					string addUrl = $"{BaseUri}/api/holiday/add?access_token={AccessToken}";
					var addResult = ChilkatHttpPostJson("AddOrModifyHoliday", addUrl, timescheduleSettings.ToString(), 10, 10);

					index++;
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
				evt.EventCode = "SE067";
			}

			evt.EventTime = DateTime.Now;
			RaiseEvent(evt);
		}

		/// <summary>
		/// Lists existing schedule names, then builds a body for each valid schedule: twelve
		/// interval slots, each with 00:00 start and end for every weekday and three holiday types.
		/// Each schedule interval fills the first free slot for its days among interval1 to
		/// interval3. The body is posted to edit if the name exists, or to add if it does not.
		/// Listed names not written here, including those of invalid schedules, are then deleted.
		/// </summary>
		protected override void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules)
		{
			UCommon.UEventArgs evt = new UCommon.UEventArgs();
			evt.ControllerID = ControllerID;
			evt.SubControllerID = 0;
			evt.Source = UCommon.EventSource.Controller;
			evt.EventCode = "SE064";

			try
			{
				var existingSchedules = new List<string>();
				var paginationRequired = true;
				var pageNumber = 1;
				do
				{
					int status = -1;
					string data = ChilkatHttpGet("AddOrModifyTimeschedule()", $"{BaseUri}/api/timezone/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}", 10, 10, out status);

					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var timeSchedulesJson = response["data"] as Newtonsoft.Json.Linq.JArray;

						foreach (var timeSchedule in timeSchedulesJson)
						{
							// The built-in all-day schedule is left out of the list, so the delete
							// pass never removes it.
							if (timeSchedule["name"].ToString().Equals("24-Hour Accessible"))
							{
								continue;
							}
							existingSchedules.Add(timeSchedule["name"].ToString());
						}
						if (timeSchedulesJson.Count < PAGE_SIZE)
						{
							// We've got all of the schedules
							paginationRequired = false;
						}

						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);

				foreach (var schedule in timeSchedules)
				{
					// Matches the name that AccessLevels looks for: ScheduleID 4 gives
					// "TimeSchedule4".
					string scheduleName = string.Format("TimeSchedule{0}", schedule.ScheduleID);
					if (schedule.IsValidSchedule())
					{
						var timescheduleSettings = new Newtonsoft.Json.Linq.JObject();
						timescheduleSettings.Add(new Newtonsoft.Json.Linq.JProperty("name", scheduleName));

						var emptyInterval = new Newtonsoft.Json.Linq.JObject();
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("fridayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("fridayStart", "00:00"));

						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("holidayType1End", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("holidayType1Start", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("holidayType2End", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("holidayType2Start", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("holidayType3End", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("holidayType3Start", "00:00"));

						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("mondayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("mondayStart", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("saturdayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("saturdayStart", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("sundayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("sundayStart", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("thursdayStart", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("thursdayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("tuesdayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("tuesdayStart", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("wednesdayEnd", "00:00"));
						emptyInterval.Add(new Newtonsoft.Json.Linq.JProperty("wednesdayStart", "00:00"));

						// Twelve slots are sent, but the loops below fill only interval1 to
						// interval3.
						for (int i = 1; i <= 12; i++)
						{
							timescheduleSettings.Add(string.Format("interval{0}", i), emptyInterval);
						}

						foreach (var interval in schedule.Intervals)
						{
							if (interval == null)
							{
								continue;
							}
							// StartTime and StopTime are HHMM integers: 830 gives "08:30" (830 /
							// 100 = 8, 830 % 100 = 30), and 1745 gives "17:45".
							string start = $"{interval.StartTime / 100:d2}:{interval.StartTime % 100:d2}";
							string stop = $"{interval.StopTime / 100:d2}:{interval.StopTime % 100:d2}";

							// A slot counts as free while its End is still "00:00". Each interval
							// takes the first free slot of the three for each of its days; a
							// fourth interval on the same day finds none and is not written.
							if (interval.Monday) // Monday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["mondayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["mondayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["mondayEnd"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Tuesday) // Tuesday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["tuesdayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["tuesdayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["tuesdayEnd"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Wedensday) // Wednesday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["wednesdayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["wednesdayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["wednesdayEnd"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Thursday) // Thursday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["thursdayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["thursdayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["thursdayEnd"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Friday) // Friday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["fridayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["fridayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["fridayEnd"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Saturday) // Saturday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["saturdayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["saturdayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["saturdayEnd"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Sunday) // Sunday
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["sundayEnd"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["sundayStart"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["sundayEnd"]).Value = stop;
										break;
									}
								}
							}

							// Holiday flags use the same first-free-slot rule, against the
							// holidayType1 to holidayType3 fields.
							if (interval.Holiday1) // Holiday1
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType1End"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType1Start"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType1End"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Holiday2) // Holiday2
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType2End"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType2Start"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType2End"]).Value = stop;
										break;
									}
								}
							}
							if (interval.Holiday3) // Holiday3
							{
								for (int i = 1; i <= 3; i++)
								{
									if (((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType3End"]).Value.Equals("00:00"))
									{
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType3Start"]).Value = start;
										((Newtonsoft.Json.Linq.JValue)timescheduleSettings[string.Format("interval{0}", i)]["holidayType3End"]).Value = stop;
										break;
									}
								}
							}
						}

						// For example, when "TimeSchedule4" is already listed, the URL path is
						// /api/timezone/edit/TimeSchedule4; otherwise it is /api/timezone/add.
						string postUrl = $"{BaseUri}/api/timezone/{(existingSchedules.Contains(scheduleName) ? $"edit/{scheduleName}" : "add")}?access_token={AccessToken}";
						var postResult = ChilkatHttpPostJson("AddOrModifyTimeschedule() Add/Update", postUrl, timescheduleSettings.ToString(), 5, 5);
						// Removing the name keeps this schedule out of the delete pass below.
						existingSchedules.Remove(scheduleName);
					}
				}

				// Whatever remains was on the server but not written above, and each such name
				// gets a delete request.
				foreach (var schedule in existingSchedules)
				{
					string deleteUrl = $"{BaseUri}/api/timezone/{schedule}?access_token={AccessToken}";
					var deleteResult = ChilkatHttpPostJson("AddOrModifyTimeschedule() - Delete", deleteUrl, "", 5, 5);
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
				evt.EventCode = "SE065";
			}

			evt.EventTime = DateTime.Now;
			RaiseEvent(evt);
		}

		/// <summary>
		/// Lists every server access level as name/id pairs, then sends one person/add per user.
		/// Each body carries the pin from the user ID, any names, the card numbers, the ids of
		/// matching access levels, a disabled flag and a cached photo if one exists. The event is
		/// raised only for full downloads, so a failed mobile-credential update is only logged.
		/// </summary>
		protected override void AddOrModifyUsers(List<Personnel> users, bool isFullDownload)
		{
			UCommon.UEventArgs evt = new UCommon.UEventArgs();
			evt.ControllerID = ControllerID;
			evt.SubControllerID = 0;
			evt.Source = UCommon.EventSource.Controller;
			evt.EventCode = "SE062";

			try
			{
				// Retrieve all of the AccessLevels that we know
				var accessLevels = new List<KeyValuePair<string, string>>();
				var paginationRequired = true;
				var pageNumber = 1;

				do
				{
					string url = $"{BaseUri}/api/accLevel/list?pageNo={pageNumber}&pageSize={PAGE_SIZE}&access_token={AccessToken}";
					int status = -1;

					string data = ChilkatHttpGet("AccessLevels() - get existing acls", url, 10, 10, out status);

					if (!string.IsNullOrEmpty(data))
					{
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var aclsJson = response["data"] as Newtonsoft.Json.Linq.JArray;
						foreach (var acl in aclsJson)
						{
							string accessLevelName = acl["name"].ToString();
							string accessLevelId = acl["id"].ToString();
							accessLevels.Add(new KeyValuePair<string, string>(accessLevelName, accessLevelId));
						}

						if (aclsJson.Count() < PAGE_SIZE)
						{
							// We've got all of the access levels
							paginationRequired = false;
						}

						pageNumber++;
					}
					else
					{
						paginationRequired = false;
					}
				}
				while (paginationRequired);

				foreach (var user in users)
				{
					var addJson = new Newtonsoft.Json.Linq.JObject();
					// The user ID becomes the pin, which RemoveUser later uses to address the same
					// person.
					addJson.Add(new Newtonsoft.Json.Linq.JProperty("pin", user.ID.ToString()));
					if (!string.IsNullOrEmpty(user.FirstName))
					{
						addJson.Add("name", user.FirstName);
					}

					if (!string.IsNullOrEmpty(user.LastName))
					{
						addJson.Add("lastName", user.LastName);
					}

					// Cards are ordered by credential ID. Credential 2 with card 111 and
					// credential 1 with card 222 give cardNo "222" and supplyCards "111". With
					// three cards, the last two are comma-joined.
					var credentials = user.Credentials.OrderBy(z => z.ID).Select(z => z.CardNumber.ToString()).ToArray();
					if (credentials.Length > 0)
					{
						addJson.Add("cardNo", credentials[0]);
					}
					if (credentials.Length > 1)
					{
						addJson.Add("supplyCards", string.Join(",", credentials, 1, credentials.Length - 1));
					}

					// Copy in the accesslevels
					List<string> aclString = new List<string>();
					foreach (var acl in user.AccessLevels)
					{
						// Level 5 matches "ACL 005 TS001" and "ACL 005 TS012". The trailing space
						// keeps level 100 from matching "ACL 1000 TS001".
						var accessLevelsforAcl = accessLevels.Where(z => z.Key.StartsWith(string.Format("ACL {0:d3} ", acl))).ToList();
						accessLevelsforAcl.ForEach(z => aclString.Add(z.Value));
					}

					// An empty string is sent when no level matched.
					addJson.Add("accLevelIds", aclString.Count > 0 ? string.Join(",", aclString) : string.Empty);

					// Enable/disable the users
					addJson.Add("isDisabled", !user.UserEnabled);

					// And add the user
					if (!string.IsNullOrEmpty(user.PhotoName))
					{
						// Photos come from a shared cache keyed by photo name. A name not in the
						// cache sends no photo fields, and when it is found the same base64 string
						// fills both photo properties.
						if (ZKManager.PersonnelPhotos.TryGetValue(user.PhotoName, out PhotoCache pc))
						{
							string base64String = System.Convert.ToBase64String(pc.PhotoData);
							addJson.Add("personPhoto", base64String);
							addJson.Add("vislightPhoto", base64String);
						}
					}

					string updatedUrl = $"{BaseUri}/api/person/add?access_token={AccessToken}";
					// The add endpoint is used for new and existing people alike, and its reply is
					// not inspected.
					var updateeResult = ChilkatHttpPostJson("AddOrModifyUsers() - AddUser", updatedUrl, addJson.ToString(), 5, 5);
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
				evt.EventCode = "SE063";
			}

			if (isFullDownload)
			{
				RaiseEvent(evt);
			}
		}

		/// <summary>
		/// Does nothing for this controller.
		/// </summary>
		protected override void InputMasking(Input input, bool masking)
		{
		}

		/// <summary>
		/// Does nothing for this controller.
		/// </summary>
		protected override void MaskDoorContact(int doorID, DoorMaskType maskType)
		{
		}

		/// <summary>
		/// Users with no credentials left are deleted by pin. Other users are fetched and re-posted
		/// with cardNo and supplyCards rebuilt from their remaining credentials, in list order
		/// rather than sorted by ID. An exception for one user is caught outside the loop, so the
		/// users after it are not processed.
		/// </summary>
		protected void RemoveUser(List<Personnel> users)
		{
			try
			{
				var http = new Chilkat.Http();
				foreach (var user in users)
				{
					if (user.Credentials.Count == 0)
					{
						string deleteUrl = $"{BaseUri}/api/person/delete/{user.ID}?access_token={AccessToken}";
						// ChilkatHttpPostJson returns an empty string on failure, and parsing that
						// throws, which ends the loop through the catch.
						var result = Newtonsoft.Json.Linq.JObject.Parse(ChilkatHttpPostJson("() - RemoveUser", deleteUrl, string.Empty, 5, 5));
					}
					else
					{
						string getUrl = $"{BaseUri}/api/person/get/{user.ID}?access_token={AccessToken}";
						int status = -1;
						string data = ChilkatHttpGet("() - GeteUser", getUrl, 5, 5, out status);
						var response = Newtonsoft.Json.Linq.JObject.Parse(data);
						var addJson = response["data"];
						var credentials = user.Credentials.Select(z => z.CardNumber.ToString()).ToArray();
						addJson["cardNo"] = credentials[0];
						// With one card left, supplyCards is removed from the fetched record, so
						// earlier extra cards are not sent back.
						if (credentials.Length > 1)
						{
							addJson["supplyCards"] = string.Join(",", credentials, 1, credentials.Length - 1);
						}
						else
						{
							((Newtonsoft.Json.Linq.JObject)addJson).Remove("supplyCards");
						}
						string url = $"{BaseUri}/api/person/add?access_token={AccessToken}";
						var result = ChilkatHttpPostJson("() - RemoveUser", url, addJson.ToString(), 5, 5);
					}
				}
			}
			catch (Exception e)
			{
				Logger.Error(e, $"Controller {ControllerID} : RemoveUser()");
			}
		}

		/// <summary>
		/// Does nothing; ProcessZKEvent uses the overload below.
		/// </summary>
		protected override void SubcontrollerOnlineMessage(uint subcontroller)
		{
		}

		/// <summary>
		/// Raises a device online event stamped with the transaction's time instead of the current
		/// time.
		/// </summary>
		protected void SubcontrollerOnlineMessage(uint subcontroller, DateTime evtDateTime)
		{
			try
			{
				UCommon.UEventArgs evt = new UCommon.UEventArgs();
				evt.ControllerID = ControllerID;
				evt.SubControllerID = subcontroller;
				evt.IPAddress = Address;
				evt.DeviceID = 22000; // Override this for the ACU
				evt.Source = UCommon.EventSource.Device;
				evt.EventCode = "DO199";
				evt.EventTime = evtDateTime;
				RaiseEvent(evt);
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
		}

		/// <summary>
		/// Real-time poll run by RealtimeEventPollTimer. It makes one transaction/monitor GET whose
		/// timestamp parameter joins the driver id and ControllerID, and processes each returned
		/// record in order. It then raises one last-event-time update per door that had records.
		/// The request is a plain Chilkat call without the timeouts or failure mapping of
		/// ChilkatHttpGet, and the timer is re-armed in finally after every run.
		/// </summary>
		protected void PollForEvents(Object placeholder)
		{
			try
			{
				var devicesWithNewEvents = new List<string>();

				// Poll for events
				// GET /transaction/monitor - Get Real-Time Event Records
				string url = $"{BaseUri}/api/transaction/monitor?timestamp={UBaseService.DriverId}.{ControllerID}&access_token={AccessToken}";
				var http = new Chilkat.Http();

				string data = http.QuickGetStr(url);
				if (!string.IsNullOrEmpty(data))
				{
					var response = Newtonsoft.Json.Linq.JObject.Parse(data);
					var transactionsJson = response["data"] as Newtonsoft.Json.Linq.JArray;
					if (transactionsJson != null)
					{
						foreach (var evt in transactionsJson)
						{
							var doorId = ProcessZKEvent(evt);
							// Collecting each door once means each door gets one update event per
							// poll, however many records it had.
							if (!string.IsNullOrEmpty(doorId) && !devicesWithNewEvents.Contains(doorId))
								devicesWithNewEvents.Add(doorId);
						}
					}
				}
				foreach (var doorId in devicesWithNewEvents)
				{
					// Send the minimum time to avoid missing events between polls for that door
					ZKLockInfo lockInfo = ZKLocks[doorId];
					UEventArgs eargs = new UEventArgs();
					eargs.ControllerID = ControllerID;
					eargs.SubControllerID = lockInfo.SubcontrollerAddress;
					eargs.EventCode = "UpdateLockLastEventTime";
					// LastEventTime is the newest record time ProcessZKEvent recorded for that
					// door.
					eargs.EventTime = lockInfo.LastEventTime;
					RaiseEvent(eargs);
				}
				return;
			}
			catch (Exception e)
			{
				Logger.Error(e, $"Controller {ControllerID}");
			}
			finally
			{
				RealtimeEventPollTimer.Change(EVENT_POLL_INTERVAL, Timeout.Infinite);
			}
		}

		/// <summary>
		/// Catch-up read used when the controller comes online. For each lock, it pages through the
		/// transactions of its serial number from one second after its LastEventTime until now and
		/// collects them into one array. It then processes the records in reverse and reports each
		/// affected door's new last event time. An exception on any lock ends the whole catch-up.
		/// </summary>
		protected void RetrieveEvents()
		{
			bool paginationRequired = true;
			int pageNumber = 1;

			var events = new Newtonsoft.Json.Linq.JArray();
			var lockIdsWithNewEvents = new List<string>();

			try
			{
				foreach (var lockInfo in ZKLocks.Values)
				{
					paginationRequired = true;
					pageNumber = 1;
					// The one-second step skips the record already stored as last. A lock still at
					// MinValue starts at "0001-01-01 00:00:01".
					var start = Uri.EscapeDataString(lockInfo.LastEventTime.AddSeconds(1).ToString("yyyy-MM-dd HH:mm:ss"));

					do
					{
						// end is taken again for every page, so later pages use a later end time
						// than earlier ones.
						var now = DateTime.Now;
						var end = Uri.EscapeDataString(now.ToString("yyyy-MM-dd HH:mm:ss"));
						var args = $"&startDate={start}&endDate={end}&pageNo={pageNumber}&pageSize={PAGE_SIZE}";

						string url = $"{BaseUri}/api/transaction/device/{lockInfo.SerialNumber}?access_token={AccessToken}{args}";
						var http = new Chilkat.Http();

						string data = http.QuickGetStr(url + args);
						if (!string.IsNullOrEmpty(data))
						{
							var response = Newtonsoft.Json.Linq.JObject.Parse(data);
							var eventsJson = response["data"] as Newtonsoft.Json.Linq.JArray;
							// Merge with default settings appends this page's records to the
							// combined array.
							events.Merge(eventsJson);

							if (eventsJson.Count() < PAGE_SIZE)
							{
								// We've got all of the events
								paginationRequired = false;
							}
							pageNumber++;
						}
						else
						{
							paginationRequired = false;
						}
					}
					while (paginationRequired);
				}

				// Reverse walks the combined array from end to start, so records are processed in
				// the opposite order to collection.
				foreach (var evt in events.Reverse())
				{
					var doorId = ProcessZKEvent(evt);
					if (!string.IsNullOrEmpty(doorId) && !lockIdsWithNewEvents.Contains(doorId))
						lockIdsWithNewEvents.Add(doorId);
				}
				foreach (var doorId in lockIdsWithNewEvents)
				{
					// Send the minimum time to avoid missing events between polls for that door					
					ZKLockInfo lockInfo = ZKLocks[doorId];
					UEventArgs eargs = new UEventArgs();
					eargs.ControllerID = ControllerID;
					eargs.SubControllerID = lockInfo.SubcontrollerAddress;
					eargs.EventCode = "UpdateLockLastEventTime";
					eargs.EventTime = lockInfo.LastEventTime;

					RaiseEvent(eargs);
				}
			}
			catch (Exception e)
			{
				Logger.Error(e, $"Controller : {ControllerID} - RetrieveEvents()\n");
			}
		}

		/// <summary>
		/// Turns one transaction record into events. It finds the lock by devSn, advances
		/// LastRetrievedEvent and the lock's LastEventTime, maps eventNumber through ZKEventCode to
		/// a code, source and device id, and raises the event. It returns the matched lock's door
		/// id, or an empty string when no lock has that serial number. The id is set before
		/// parsing, so it is still returned when a later step throws.
		/// </summary>
		protected string ProcessZKEvent(Newtonsoft.Json.Linq.JToken evtToProcess)
		{
			string doorId = string.Empty;
			try
			{
				var evtSerialNumber = evtToProcess["devSn"].ToString();
				// Any and First scan the map twice with the same test. A lock whose SerialNumber
				// is still null makes Equals throw, and the record is logged and dropped.
				if (ZKLocks.Any(z => z.Value.SerialNumber.Equals(evtSerialNumber)))
				{
					ZKLockInfo lockInfo = ZKLocks.First(z => z.Value.SerialNumber.Equals(evtSerialNumber)).Value;
					doorId = lockInfo.DoorID;
					// A non-numeric eventNumber, or an eventTime that DateTime.Parse cannot read
					// in the current culture, throws here, and the record is logged and dropped.
					ZKEventCode evtCode = (ZKEventCode)int.Parse(evtToProcess["eventNumber"].ToString());
					var eventTime = DateTime.Parse((string)evtToProcess["eventTime"]);
					if (LastRetrievedEvent < eventTime)
					{
						LastRetrievedEvent = eventTime;
					}
					UEventArgs evt = new UEventArgs { ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime };
					// Only moves forward, so an older record never pulls the lock's position back.
					if (lockInfo.LastEventTime < eventTime)
					{
						lockInfo.LastEventTime = eventTime;
					}

					switch (evtCode)
					{
						case ZKEventCode.MomentaryUnlock:
							evt.Source = EventSource.EntryReader;
							evt.EventCode = "OO006";
							evt.DeviceID = 1;
							string statusUrl = $"{BaseUri}/api/door/doorStateById?doorId={lockInfo.DoorID}&access_token={AccessToken}";
							int status = -1;
							string data = ChilkatHttpGet("GetDoorList()", statusUrl, 10, 10, out status);
							break;

						// Two events: the reader event is raised at once, then evt is replaced so
						// the entry-reader event is raised last by the common check at the end.
						case ZKEventCode.RemoteLock:
							UCommon.UEventArgs evt2 = new UCommon.UEventArgs { Source = EventSource.Reader, ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime, DeviceID = 1, EventCode = "RI016" };
							RaiseEvent(evt2);
							evt = new UCommon.UEventArgs { Source = EventSource.EntryReader, ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime, DeviceID = 1, EventCode = "OO003" };
							break;

						case ZKEventCode.AccessGranted:
							evt.EventCode = "RO001";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;

							// Face verifications get their own code and carry the pin; all other
							// access-granted records carry the card number.
							if (evtToProcess["verifyModeName"].ToString().Equals("face", StringComparison.InvariantCultureIgnoreCase))
							{
								evt.EventCode = "RO901";
								evt.Data2 = evtToProcess["pin"].ToString();
							}
							else
							{
								evt.Data2 = evtToProcess["cardNo"].ToString();
							}
							break;

						case ZKEventCode.AccessGrantedDoorUnlocked:
							evt.EventCode = "RO020";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.AccessDeniedTime:
							evt.EventCode = "RO005";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.AccessDenied:
							evt.EventCode = "RO003";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.AccessDeniedNotInDatabase:
							evt.EventCode = "RO009";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.AccessDeniedCard:
							evt.EventCode = "RO009";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.AccessDeniedHighTemperature:
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.AccessDeniedNoMask:
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.ReaderModeDisabled:
							evt.EventCode = "RO007";
							evt.Source = EventSource.Reader;
							evt.DeviceID = 1;
							break;

						case ZKEventCode.DoorTamper:
							evt.Source = EventSource.Device;
							evt.EventCode = "DO299";
							evt.DeviceID = 1;
							break;

						case ZKEventCode.DoorHeldOpen:
							evt.Source = EventSource.AuxInput;
							evt.EventCode = "IO008";
							evt.DeviceID = 1;
							break;

						case ZKEventCode.DoorForced:
							evt.Source = EventSource.AuxInput;
							evt.EventCode = "IO009";
							evt.DeviceID = 1;
							break;

						case ZKEventCode.DoorOpened:
							evt.Source = EventSource.AuxInput;
							evt.EventCode = "IO012";
							evt.DeviceID = 1;
							break;

						case ZKEventCode.DoorClosed:
							evt.Source = EventSource.AuxInput;
							evt.EventCode = "IO011";
							evt.DeviceID = 1;
							break;

						// Handled by the overload that keeps the record's time. evt gets no code
						// in this case.
						case ZKEventCode.SubcontrollerOnline:
						case ZKEventCode.SubcontrollerOnline2:
							SubcontrollerOnlineMessage(lockInfo.SubcontrollerAddress, eventTime);
							break;

						// Raises the aux-input event first (DeviceID 2), then replaces evt with
						// the entry-reader event raised at the end.
						case ZKEventCode.RequestToExit:
							evt2 = new UCommon.UEventArgs { Source = EventSource.AuxInput, ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime, DeviceID = 2, EventCode = "IO010" };
							RaiseEvent(evt2);
							evt = new UCommon.UEventArgs { Source = EventSource.EntryReader, ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime, DeviceID = 1, EventCode = "OO006" };
							break;

						// Same two-step pattern: a reader event now, then the entry-reader event
						// raised at the end.
						case ZKEventCode.UnlockDoor: // Added intercom unlock
							evt2 = new UCommon.UEventArgs { Source = EventSource.Reader, ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime, DeviceID = 1, EventCode = "RI002" };
							RaiseEvent(evt2);
							evt = new UCommon.UEventArgs { Source = EventSource.EntryReader, ControllerID = lockInfo.ControllerID, DeviceUnid = lockInfo.DeviceID, SubControllerID = lockInfo.SubcontrollerAddress, EventTime = eventTime, DeviceID = 1, EventCode = "OO004" };
							break;

						case ZKEventCode.RequestToExitDoorNotUsed:
							evt.Source = EventSource.AuxInput;
							evt.EventCode = "IO014";
							evt.DeviceID = 2;
							break;

						// Marks the lock offline, so a later GetDoorStates(true) raises an online
						// event when the server reports the lock connected again.
						case ZKEventCode.SubcontrollerOffline:
							evt.Source = EventSource.Device;
							evt.EventCode = "DO099";
							evt.DeviceID = 0;
							lockInfo.LockOnline = false;
							break;

						case ZKEventCode.LockdownOn:
							evt.Source = EventSource.Reader;
							evt.EventCode = "RI001";
							evt.DeviceID = 1;
							break;

						case ZKEventCode.LockdownOff:
							evt.Source = EventSource.Reader;
							evt.EventCode = "RI018";
							evt.DeviceID = 1;
							break;
					}

					// Only an event with a code assigned is raised, so cases that set no code
					// produce nothing here.
					if (!string.IsNullOrEmpty(evt.EventCode))
					{
						RaiseEvent(evt);
					}
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
			return doorId;
		}

		/// <summary>
		/// Blocking GET with the given connect and read timeouts. Any non-zero ConnectFailReason
		/// becomes a WebException, which the calling methods catch and log. Otherwise the body and
		/// LastStatus are returned. Callers test the body with IsNullOrEmpty to detect HTTP-level
		/// failures.
		/// </summary>
		protected override string ChilkatHttpGet(string callerName, string url, int timeout, int readTimeout, out int status)
		{
			string strResponse = string.Empty;

			var http = new Chilkat.Http();
			http.ConnectTimeout = timeout;
			http.ReadTimeout = readTimeout;

			strResponse = http.QuickGetStr(url); // Gets HTML from a URL (as a string)

			if (http.ConnectFailReason != 0)
			{
				// The connection failed for some reason..
				System.Net.WebException connectionException = null;
				switch (http.ConnectFailReason)
				{
					case 2: // Name Lookup Failed
						connectionException = new System.Net.WebException("DNS lookup failed", System.Net.WebExceptionStatus.NameResolutionFailure);
						break;
					case 3: // Could not connect before DNS Timeout
						connectionException = new System.Net.WebException("DNS timeout", System.Net.WebExceptionStatus.NameResolutionFailure);
						break;
					case 4: // Some application aborted the connection (this occurs in the progress event if it returns false)
						connectionException = new System.Net.WebException("Aborted by application.", System.Net.WebExceptionStatus.RequestCanceled);
						break;
					case 5: // An internal failure that is probably not possible under normal circumstances.
						connectionException = new System.Net.WebException("Internal failure.", System.Net.WebExceptionStatus.SendFailure);
						break;
					case 6: // A timeout occurred before the connection could complete. If this occurs while connecting through a HTTP proxy server, then the destination IP/port might not be correct or a firewall is blocking the connection.
						connectionException = new System.Net.WebException("Connect Timed Out", System.Net.WebExceptionStatus.Timeout);
						break;
					case 7: // The connection (proxy or destination) actively refused the connection, or the connection failed for some other reason.
						connectionException = new System.Net.WebException("Connect Rejected (or failed for some other reason)", System.Net.WebExceptionStatus.ConnectFailure);
						break;
					case 50: // HTTP proxy was configured with login/password, but the login failed.
						connectionException = new System.Net.WebException("HTTP proxy authentication failure", System.Net.WebExceptionStatus.TrustFailure);
						break;

					// TLS Errors   
					case 100:
						connectionException = new System.Net.WebException("TLS internal error.", System.Net.WebExceptionStatus.SecureChannelFailure);
						break;
					case 101:
					case 102:
					case 103:
					case 104:
					case 105:
					case 108:
					case 109:
					case 110:
					case 111:
					case 112:
					case 113:
					case 114:
					case 115:
					case 116:
						connectionException = new System.Net.WebException($"Something wrong with the TLS setup. : {http.ConnectFailReason}", System.Net.WebExceptionStatus.ProtocolError);
						break;
					case 106:
						connectionException = new System.Net.WebException($"Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {http.ConnectFailReason}", System.Net.WebExceptionStatus.TrustFailure);
						break;
					case 107:
						connectionException = new System.Net.WebException($"Unacceptable TLS protocol version. : {http.ConnectFailReason}", System.Net.WebExceptionStatus.ProtocolError);
						break;

					default:
						connectionException = new System.Net.WebException($"No clue what just happened. : {http.ConnectFailReason}", System.Net.WebExceptionStatus.UnknownError);
						break;
				}
				if (connectionException != null)
					throw connectionException;
			}
			// status is assigned only on this success path; when the method throws, the caller's
			// variable keeps its initial -1.
			status = http.LastStatus;
			return strResponse;
		}

		/// <summary>
		/// POSTs json as application/json and returns the response body, or an empty string on any
		/// failure. Connection failures are mapped to WebException as in ChilkatHttpGet, but they
		/// are caught and logged here, so callers never see them. The HTTP status is not checked.
		/// </summary>
		protected override string ChilkatHttpPostJson(string callerName, string url, string json, int timeout, int readTimeout)
		{
			string strResponse = string.Empty;

			try
			{
				var http = new Chilkat.Http();
				http.ConnectTimeout = timeout;
				http.ReadTimeout = readTimeout;
				Chilkat.HttpResponse pResp = http.PostJson2(url, "application/json", json);
				if (http.ConnectFailReason != 0)
				{
					// The connection failed for some reason..
					System.Net.WebException connectionException = null;
					switch (http.ConnectFailReason)
					{
						case 2: // Name Lookup Failed
							connectionException = new System.Net.WebException("DNS lookup failed", System.Net.WebExceptionStatus.NameResolutionFailure);
							break;
						case 3: // Could not connect before DNS Timeout
							connectionException = new System.Net.WebException("DNS timeout", System.Net.WebExceptionStatus.NameResolutionFailure);
							break;
						case 4: // Some application aborted the connection (this occurs in the progress event if it returns false)
							connectionException = new System.Net.WebException("Aborted by application.", System.Net.WebExceptionStatus.RequestCanceled);
							break;
						case 5: // An internal failure that is probably not possible under normal circumstances.
							connectionException = new System.Net.WebException("Internal failure.", System.Net.WebExceptionStatus.SendFailure);
							break;
						case 6: // A timeout occurred before the connection could complete. If this occurs while connecting through a HTTP proxy server, then the destination IP/port might not be correct or a firewall is blocking the connection.
							connectionException = new System.Net.WebException("Connect Timed Out", System.Net.WebExceptionStatus.Timeout);
							break;
						case 7: // The connection (proxy or destination) actively refused the connection, or the connection failed for some other reason.
							connectionException = new System.Net.WebException("Connect Rejected (or failed for some other reason)", System.Net.WebExceptionStatus.ConnectFailure);
							break;
						case 50: // HTTP proxy was configured with login/password, but the login failed.
							connectionException = new System.Net.WebException("HTTP proxy authentication failure", System.Net.WebExceptionStatus.TrustFailure);
							break;

						// TLS Errors   
						case 100:
							connectionException = new System.Net.WebException("TLS internal error.", System.Net.WebExceptionStatus.SecureChannelFailure);
							break;
						case 101:
						case 102:
						case 103:
						case 104:
						case 105:
						case 108:
						case 109:
						case 110:
						case 111:
						case 112:
						case 113:
						case 114:
						case 115:
						case 116:
							connectionException = new System.Net.WebException($"Something wrong with the TLS setup. : {http.ConnectFailReason}", System.Net.WebExceptionStatus.ProtocolError);
							break;
						case 106:
							connectionException = new System.Net.WebException($"Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {http.ConnectFailReason}", System.Net.WebExceptionStatus.TrustFailure);
							break;
						case 107:
							connectionException = new System.Net.WebException($"Unacceptable TLS protocol version. : {http.ConnectFailReason}", System.Net.WebExceptionStatus.ProtocolError);
							break;

						default:
							connectionException = new System.Net.WebException($"No clue what just happened. : {http.ConnectFailReason}", System.Net.WebExceptionStatus.UnknownError);
							break;
					}
					if (connectionException != null)
						throw connectionException;
				}
				else
				{
					// A null response object leaves the empty string to be returned.
					if (pResp != null)
						strResponse = pResp.BodyStr;
				}
			}
			catch (Exception e)
			{
				Logger.Error(e);
			}
			return strResponse;
		}
	}
}
