using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using System.Collections.Concurrent;
using System.Threading;
using System.IO;
using OleDbMariaDB;
using VideoOS.Platform;
using IS2000Common.Enums;
using IS2000Common;
using IS2000Common.BaseClass;
using System.Collections;
using System.Data;
using System.Text.RegularExpressions;
using ISMilestone.Objects;
using IS2000Common.Network;
using Microsoft.Win32;
using IS2000_Library;
using System.Drawing;
using System.Drawing.Imaging;
using IS2000Common.ISGraphics;

namespace ISMilestone
{
    public class MilestoneVideoManager : VideoManager, IDisposable
    {
        #region [Private Static Variables]
        /// <summary>
        /// Event IDs that count as card activity. PollDatabaseForEvents upper-cases each event's
        /// Event_ID and, on a match, looks up the buffered person whose credential equals the
        /// event's Data value, so that person's photo can be pushed before the event itself.
        /// </summary>
        private static readonly string[] ACCESS_EVENT = new string[] { "RO001", "RO002", "RO003", "RO004", "RO005", "RO006", "RO007", "RO008", "RO009", "RO010", "RO011", "RO012", "RO013", "RO014", "RO015", "RO016", "RO017", "RO018", "RO020", "RO021", "RO022", "RO023", "RO024", "RO025", "RO026", "RO027", "RO028", "RO029", "RO030", "RO031", "RO032", "RO033", "RO034", "RO035", "RO036", "RO037", "RO038", "RO039", "RO040", "RO041", "RO042", "RO043", "RO044", "RO045", "RO046", "RO047", "RO048", "RO070", "RO071", "RO072", "RO073", "RO074", "RO075" };
        /// <summary>
        /// Delay before the first run of each of the three timers created in StartACMListener: the
        /// command watcher, the event poller and the alarm poller.
        /// </summary>
        private static readonly int TIMER_START_DELAY = 5000; //ms
        /// <summary>
        /// Each timer is created one-shot (period -1), and its callback re-arms it with this delay
        /// in its finally block. A new run therefore starts 200 ms after the previous one ends, and
        /// runs of the same callback never overlap, however long a poll takes.
        /// </summary>
        private static readonly int COMMANDWATCHER_HEARTBEAT = 200; //ms
        #endregion

        /// <summary>
        /// Settings file read through ISINIFile. Section EventID holds the two persisted cursors,
        /// section Driver holds PrebufferPersonnel and the photo size, and sections LastEvent and
        /// LastAlarm hold per-client indexes keyed by the name a client logs on with.
        /// </summary>
        internal static readonly string MILESTONE_INI_FILE = "milestone.ini";
        private static readonly int MAX_RETRIES = 3;
        /// <summary>
        /// Eagerly created singleton. The private constructor reads the registry, system settings
        /// and the ini file and catches its own exceptions, so a failed step still leaves the
        /// instance in place, with every setting after that step unset.
        /// </summary>
        private static MilestoneVideoManager _instance = new MilestoneVideoManager();

        #region [Private Member Variables]
        /// <summary>
        /// Driver_Type values from the Drivers table, matched as strings in GetDriverInfo to choose
        /// a ControllerModel. The same numbers appear in the controller and device queries below.
        /// </summary>
        private const string DORVEVIA = "12000";
        private const string AZURE = "22000";
        private const string AXIS = "26000";
        private const string HID = "19000";
        /// <summary>
        /// Strips every non-digit; used to take the number out of the last address segment, so "R2"
        /// becomes "2".
        /// </summary>
        private Regex NUMERIC = new Regex(@"[^0-9]");
        /// <summary>
        /// Stamped by every BroadcastToACM call. CommandWatcher queues a heartbeat once more than
        /// 10 seconds have passed since the last stamp.
        /// </summary>
        private DateTime LastSentData { get; set; } = DateTime.Now;
        /// <summary>
        /// Target size for scaled personnel photos, read from the Driver section of the ini file.
        /// 300 is used when the value is missing, unparsable or zero.
        /// </summary>
        private static int PhotoWidth { get; set; }
        private static int PhotoHeight { get; set; }

        #endregion

        #region [members]
        TimerCallback tcb;
        TimerCallback eventTimerCallback;
        TimerCallback alarmTimerCallback;
        Timer _pollTimer;
        Timer _eventPollTimer;
        Timer _alarmPollTimer;
        /// <summary>
        /// Maps Driver_ID to controller model. Filled once by GetDriverInfo, and looked up by the
        /// first dotted segment of a device address, parsed as a double, in SetReaderMode and
        /// MomentaryUnlock.
        /// </summary>
        Dictionary<double, ControllerModel> _driverLookup;
        /// <summary>
        /// IDs of people whose photo has already been pushed after an access event. Cleared on
        /// every socket disconnect, so after a disconnect each person's photo is pushed again once,
        /// on their next access event.
        /// </summary>
        List<string> _sentUserPhotos;
        DateTime _lastSentTime;
        /// <summary>
        /// Identified clients, keyed by the name sent in their RC600 logon. Only sockets in this
        /// map receive broadcasts and have their send queues flushed; guarded by
        /// _connectedACMClientsLock.
        /// </summary>
        Dictionary<string, ISSocket> _connectedACMClients;
        object _sdkCommandQueueLock = new object();
        object _connectedACMClientsLock = new object();
        object _personnelBufferLock = new object();
        object _processingQueueLock = new object();
        object _pollingEventsLock = new object();
        object _pollingAlarmsLock = new object();
        private Dictionary<Guid, List<byte[]>> _commandBuffer;
        /// <summary>
        /// Personnel keyed by their ID text. Built by GetPersonnelFromDB and
        /// GetSinglePersonnelFromDB and searched by credential when access events arrive; writes go
        /// through _personnelBufferLock.
        /// </summary>
        private Dictionary<string, Personnel> _personnelBuffer;
        /// <summary>
        /// Sockets that have connected but not yet sent RC600, keyed by remote address, so a second
        /// connection from the same address replaces the first entry. Shares
        /// _connectedACMClientsLock with the identified map.
        /// </summary>
        private Dictionary<string, ISSocket> _connectedButNotIdentified;
        /// <summary>
        /// Messages received from clients. CommandWatcher always dequeues from here before the
        /// heartbeat queue, under _sdkCommandQueueLock.
        /// </summary>
        Queue<string> _priorityCommandQueue = new Queue<string>();
        /// <summary>
        /// Lower-priority queue. In the code here only the RC999 heartbeat is added to it, by
        /// CommandWatcher itself.
        /// </summary>
        Queue<string> _sdkCommandQueue = new Queue<string>();
        ISTcpServer _tcpServer;
        private static ISINIFile _iniFile;
        private bool _sentCommand = false;
        /// <summary>
        /// Per-client event index, loaded from the LastEvent ini section when a client first
        /// identifies. _sentAlarms holds the matching alarm index from LastAlarm.
        /// </summary>
        private Dictionary<string, long> _sentEvents;
        private Dictionary<string, long> _sentAlarms;
        private Thread _bufferThread;
        private bool _isPollingEvents = false;
        private bool _isPollingAlarms = false;
        /// <summary>
        /// Helper library used for reading system settings, decoding the password, opening and
        /// closing the named "access" and "hardware" connections, looking up controller and device
        /// status, and building TSQL text.
        /// </summary>
        LibFunctions functions;
        /// <summary>
        /// BadgePath value read from the registry in the constructor.
        /// </summary>
        private String _badgePath = String.Empty;
        #endregion


        #region [private properties]
        /// <summary>
        /// Flag guarded by its own lock, so reads and writes from timer threads see a consistent
        /// value. IsRetrievingAlarms below follows the same pattern with a separate lock.
        /// </summary>
        private bool IsRetrievingEvents
        {
            get
            {
                lock (_pollingEventsLock)
                {
                    return _isPollingEvents;
                }
            }
            set
            {
                lock (_pollingEventsLock)
                {
                    _isPollingEvents = value;
                }
            }
        }
        private bool IsRetrievingAlarms
        {
            get
            {
                lock (_pollingAlarmsLock)
                {
                    return _isPollingAlarms;
                }
            }
            set
            {
                lock (_pollingAlarmsLock)
                {
                    _isPollingAlarms = value;
                }
            }
        }
        #endregion

        #region [constructors]
        /// <summary>
        /// Builds every collection and the TCP server first, because ACMServerPort forwards to
        /// _tcpServer and later callbacks assume the dictionaries exist. The VideoOS SDK
        /// environment is initialized here, once, as the singleton is created.
        /// </summary>
        MilestoneVideoManager()
        {
            try
            {
                _driverLookup = new Dictionary<double, ControllerModel>();
                _connectedButNotIdentified = new Dictionary<string, ISSocket>();
                _connectedACMClients = new Dictionary<string, ISSocket>();
                _personnelBuffer = new Dictionary<string, Personnel>();
                _tcpServer = new ISTcpServer();
                _sentAlarms = new Dictionary<string, long>();
                _sentEvents = new Dictionary<string, long>();
                _sentUserPhotos = new List<string>();

                VideoOS.Platform.SDK.Environment.Initialize();
                // Default listening port. StartACMListener does not change it, so a caller wanting
                // another port must set ACMServerPort before the background thread starts the
                // listener.
                ACMServerPort = 5000;

                // The second registry path is only tried when the first key is absent. If neither
                // exists, regKey is null and GetValue throws; the catch below logs it, so the
                // database settings, ini cursors and connection string are all left unset.
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"Software\JALBELIX Corporation\IS2000\OS\", true);
                if (regKey == null) regKey = Registry.LocalMachine.OpenSubKey(@"Software\JALBELIX Corporation\DraroNex\OS\", true);
                object objBadge_Path = regKey.GetValue("BadgePath");
                _badgePath = (string)objBadge_Path;

                //Retrieve Configurations
                functions = new LibFunctions();
                // Must precede the ReadSys2 calls below, which read from the location it prepares.
                functions.init();//Initializes Path
                LocalPath = functions.ReadSys2("OS", "LocalPath", 1);
                RemotePath = functions.ReadSys2("OS", "RemotePath", 1);
                // Any text other than "0", including empty text, enables the flag; the same holds
                // for the app-role flag on the next line.
                UseSqlServer = functions.ReadSys2("OS", "SQL_SERVER", 1) != "0";
                UseAppRole = functions.ReadSys2("OS", "SQL_AppRole", 1) != "0";
                DBUserName = functions.ReadSys2("OS", "Database_UserName", 1);
                string encodedPassword = functions.ReadSys2("OS", "Database_Passwordn", 1);
                // The stored password is encoded; xKeyShow turns it back into the text placed in
                // the connection string.
                DBPassword = functions.xKeyShow(ref encodedPassword, "KEY_PLACEHOLDER");
                AccessControlDB = functions.ReadSys2("OS", "Cxn_Access_Control", 1);
                // Opens the two named connections in the helper library with flag 1. Dispose later
                // calls the same method with flag 0 for both.
                functions.Init_CXN("access", 1, 0);
                functions.Init_CXN("hardware", 1, 0);

                //Initialize event buffer
                _iniFile = new ISINIFile(MILESTONE_INI_FILE);
                // Cursor values are read as text and parsed below; the photo width and height keys
                // are optional.
                String lastEventID = _iniFile.IniReadValue("EventID", "LastEventID");
                String lastAlarmID = _iniFile.IniReadValue("EventID", "LastAlarmID");
                String preBufferPhotos = _iniFile.IniReadValue("Driver", "PrebufferPersonnel");
                String photoWidth = _iniFile.IniReadValue("Driver", "PhotoWidth");
                String photoHeight = _iniFile.IniReadValue("Driver", "PhotoHeight");
                long lastEventIndex = 0;
                long lastAlarmIndex = 0;
                int width = 300;
                int height = 300;
                // TryParse sets its out value to 0 on failure, which overwrites the 300 defaults
                // above; the two ternaries then restore them. For example, a missing PhotoWidth
                // gives width 0, so PhotoWidth becomes 300, while "180" gives 180.
                long.TryParse(lastEventID, out lastEventIndex);
                long.TryParse(lastAlarmID, out lastAlarmIndex);
                int.TryParse(photoWidth, out width);
                int.TryParse(photoHeight, out height);
                PhotoHeight = height == 0 ? 300 : height;
                PhotoWidth = width == 0 ? 300 : width;
                // Prebuffering stays on unless the setting is the word false in any letter case.
                // Missing or empty gives true, "False" gives false, and "no" gives true.
                PrebufferPersonnelPhotos = String.IsNullOrEmpty(preBufferPhotos) || !preBufferPhotos.ToUpper().Equals("FALSE") ? true : false;
                // Assigning through the properties also writes both values straight back to the
                // ini file, so the file always holds the cursor currently in use.
                LastEventID = lastEventIndex;
                LastAlarmID = lastAlarmIndex;

                //Initialize database connection
                if (UseSqlServer)
                {
                    // The connection string is the configured base followed by ";UID=" with the
                    // user name and ";PWD=" with the decoded password. When SQL Server is off,
                    // AccessControlConnString stays null, so the OleDb connections opened later
                    // get no connection string.
                    AccessControlConnString = AccessControlDB + String.Format(@";UID={0};PWD={1}", DBUserName, DBPassword);
                }
                else
                {
                    IS2000Common.Logger.Instance.LoggerWriteLine(ISLoggingLevel.Exceptions, "Not using SQL Server. Currently only supports SQL Server.");
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }
        }
        /// <summary>
        /// Returns the single instance created with the type; all timer callbacks in
        /// StartACMListener are bound to it.
        /// </summary>
        public static MilestoneVideoManager Instance
        {
            get { return _instance; }
        }
        #endregion

        #region [public Properties]
        /// <summary>
        /// Has no field of its own: reads and writes go straight to the TCP server's ListenPort.
        /// </summary>
        public int ACMServerPort
        {
            get { return _tcpServer.ListenPort; }
            set { _tcpServer.ListenPort = value; }
        }
        /// <summary>
        /// Highest Events ID already broadcast. Every assignment also persists the value to the
        /// EventID section, so polling resumes after it on restart; PollDatabaseForEvents assigns
        /// it at most once per batch. LastAlarmID below does the same for alarms.
        /// </summary>
        public long LastEventID
        {
            get { return _lastEventID; }
            set
            {
                _lastEventID = value;
                _iniFile.IniWriteValue("EventID", "LastEventID", _lastEventID.ToString());
            }
        }
        public long LastAlarmID
        {
            get { return _lastAlarmID; }
            set
            {
                _lastAlarmID = value;
                _iniFile.IniWriteValue("EventID", "LastAlarmID", _lastAlarmID.ToString());
            }
        }
        public String SDKAddress { get; set; }
        public int SDKPort { get; set; }
        public bool SDKPortConnected { get; set; }
        /// <summary>
        /// True while the TCP server reports its listener running. ConnectedClientRunner restarts
        /// the listener whenever this is false.
        /// </summary>
        public bool ACMListenerActive { get { return _tcpServer.ListenerRunning; } }

        internal String LocalPath { get; set; }
        internal String RemotePath { get; set; }
        internal String DBUserName { get; set; }
        internal String DBPassword { get; set; }
        internal String DBTimeout { get; set; }
        internal Boolean UseSqlServer { get; set; }
        internal Boolean UseAppRole { get; set; }

        internal String AccessControlDB { get; set; }
        internal String AccessControlConnString { get; set; }
        bool PrebufferPersonnelPhotos { get; set; }
        /// <summary>
        /// Lock-guarded flag for cross-thread reads and writes, backed by _processingQueue.
        /// </summary>
        internal bool ProcessingQueue
        {
            get
            {
                lock (_processingQueueLock)
                {
                    return _processingQueue;
                }
            }
            set
            {
                lock (_processingQueueLock)
                {
                    _processingQueue = value;
                }
            }
        }
        #endregion

        #region [private member variables]
        private bool _processingQueue = false;
        private long _lastEventID = 0;
        private long _lastAlarmID = 0;
        Regex dateRegex = new Regex(@"[^a-zA-Z0-9: -]");
        string[] dateTimeFormats = { "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm", "yyyyMMdd HH:mm:ss" };
        
        #region [IDisposable Member Variables]
        private bool _disposed = false;
        #endregion

        #endregion

        #region [private methods]

        #region [Command Queue Processor]
        public override void Start()
        {
        }
        public override void Stop()
        {
        }
        /// <summary>
        /// Pausing and resuming are not supported; both overrides throw NotSupportedException.
        /// </summary>
        public override void Resume()
        {
            throw new NotSupportedException();
        }
        public override void Pause()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Timer callback that drains both command queues on each run. A message is a
        /// pipe-separated line whose first field selects the action and whose third field is the
        /// device address; for example, "RC012||7.3.2.R2|" unlocks device 7.3.2.R2 momentarily.
        /// Replies go out through BroadcastToACM, and reader changes are written as command files.
        /// </summary>
        private void CommandWatcher(Object placeholderObject)
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.CommandQueue, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " Commandwatcher timer called");
            string currentCommand = String.Empty;
            // Heartbeat check. If the last broadcast was at 10:00:00.000 and this run starts at
            // 10:00:10.150, RC999 is queued; its RR999 reply restamps LastSentData, so quiet
            // periods still produce one message about every 10 seconds.
            if (LastSentData.AddSeconds(10) < DateTime.Now)
            {//send heartbeat
                _sdkCommandQueue.Enqueue("RC999||||||");
            }
            try
            {
                // Keeps dequeuing until both queues are empty, so one run can execute many
                // commands, and priority messages from clients always go first.
                while (_priorityCommandQueue.Any() || _sdkCommandQueue.Any())
                {
                    lock (_sdkCommandQueueLock)
                    {
                        currentCommand = _priorityCommandQueue.Count > 0 ? _priorityCommandQueue.Dequeue() : _sdkCommandQueue.Dequeue();
                    }
                    // Trailing whitespace is dropped before splitting. If a message has fewer than
                    // three fields, the index below throws and the catch logs it; any commands
                    // still queued then wait for the next run.
                    string[] currentCommandArray = currentCommand.TrimEnd().Split('|');

                    // An empty address field becomes "-1", which has no dotted parts, so
                    // SetReaderMode throws on it and MomentaryUnlock logs an error.
                    string deviceServerID = currentCommandArray[2] == String.Empty ? "-1" : currentCommandArray[2];
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.CommandQueue, String.Format("{0} - Processing Command : {1}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), currentCommand));
                    // Codes not listed fall through the switch and are dropped without a reply.
                    switch (currentCommandArray[0])
                    {
                        case "RC000":
                            // Each listing reply ends with a terminator message (RR101, RR102 or
                            // RR103), sent after all rows.
                            GetControllers();
                            break;
                        case "RC001":
                            GetSubControllers();
                            break;
                        case "RC002":
                            // Doors are listed per controller family in a fixed order, Axis, then
                            // HID, then the others, and FinishGetDoors sends RR103 only after all
                            // three.
                            GetDoorsAxis();
                            GetDoorsHID();
                            GetDoorsDorvevia();
                            FinishGetDoors();
                            break;
                        // RC010, RC011 and RC013 to RC018 map one-to-one onto reader modes; RC012
                        // instead triggers a momentary unlock.
                        case "RC010":
                            SetReaderMode(deviceServerID, ISReaderMode.ReadCard);
                            break;
                        case "RC011":
                            SetReaderMode(deviceServerID, ISReaderMode.ReadPin);
                            break;
                        case "RC012":
                            MomentaryUnlock(deviceServerID);
                            break;
                        case "RC013":
                            SetReaderMode(deviceServerID, ISReaderMode.Unlocked);
                            break;
                        case "RC014":
                            SetReaderMode(currentCommandArray[2], ISReaderMode.ReadCardOrPin);
                            break;
                        case "RC015":
                            SetReaderMode(deviceServerID, ISReaderMode.Locked); //locked
                            break;
                        case "RC016":
                            SetReaderMode(deviceServerID, ISReaderMode.UnlockedOnFirstCard);
                            break;
                        case "RC017":
                            SetReaderMode(deviceServerID, ISReaderMode.CardPlusFacility);
                            break;
                        case "RC018":
                            SetReaderMode(deviceServerID, ISReaderMode.ReadAllCredentials);
                            break;
                        // RC020, RC601 and ACKEVENT are accepted but take no action.
                        case "RC020":
                            break;
                        case "RC022":
                            // RC022 rebroadcasts the whole personnel buffer to every identified
                            // client.
                            SendPersonnelData(deviceServerID);
                            break;
                        // Heartbeat reply RR999 carries the current time and goes to every
                        // identified client.
                        case "RC999":
                            BroadcastToACM(String.Format("{0}|{1}||||", "RR999", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")));
                            break;
                        case "RC601":
                            break;

                        #region [Event Processing]
                        
                        case "ACKEVENT":
                            break;
                        #endregion

                    }



                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Exceptions, "Command that Failed : " + currentCommand);
            }
            finally
            {
                // Runs even after an exception, so one failing command never stops the watcher;
                // the timer fires again 200 ms later.
                _pollTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
            }
        }

        /// <summary>
        /// This is the first step in any process. It reaches into the database and retireves the latest events it finds on the database.
        /// </summary>
        /// <param name="someObject"></param>
        private void PollDatabaseForEvents(object someObject)
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - PollDatabaseForEvents Called : IsRetrievingEvents : {_isPollingEvents} ");
            try
            {
                // Each run selects unacknowledged events above the saved cursor, broadcasts each
                // one (preceded by a photo push for card events) and advances the cursor. It then
                // applies pending personnel update and delete notifications to the buffer. An
                // exception ends the run early, and the next run repeats from the unchanged
                // cursor, so events already broadcast in that run are sent again.
                long lastEventIndex = 0;
                DataSet data = new DataSet();
                using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
                {
                    using (OleDbCommand AccessControlCommand = new OleDbCommand())
                    {
                        using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                        {
                            AccessControlConnection.Open();
                            AccessControlCommand.Connection = AccessControlConnection;
                            // Only rows with an ID greater than the cursor and no User_Ack_Date
                            // are returned, so an event acknowledged before it is polled is never
                            // broadcast.
                            AccessControlCommand.CommandText = String.Format("SELECT * FROM Events WHERE ID > {0} AND User_Ack_Date IS NULL", LastEventID);
                            da.Fill(data);
                        }
                    }
                }

                //Go Through Database Events
                foreach (DataRow row in data.Tables[0].Rows)
                {
                    // Columns are cast directly, so a NULL Event_ID, Date, Time_String or Address
                    // throws and ends the run before the cursor moves.
                    string eventID = (string)row["Event_ID"];
                    DateTime date = (DateTime)row["Date"];
                    string time = (string)row["Time_String"];
                    string[] splitTime = time.Split(':');
                    string address = (string)row["Address"];

                    // The time of day comes from Time_String, not from Date: Time_String
                    // "14:05:09" combined with the Date row's day gives 14:05:09 on that day. A
                    // string without three colon-separated numbers throws here.
                    DateTime trueTime = new DateTime(date.Year, date.Month, date.Day, int.Parse(splitTime[0]), int.Parse(splitTime[1]), int.Parse(splitTime[2]));
                    // Data becomes a double, or 0 when NULL. Its text form is what is matched
                    // against credential numbers below, so Data 12345 is looked up as "12345".
                    Double data1 = !row["Data"].Equals(DBNull.Value) ? Convert.ToDouble(row["Data"]) : 0;
                    string data2 = !row["Data2"].Equals(DBNull.Value) ? (string)row["Data2"] : String.Empty;
                    // Removes leading and trailing null characters, the same character
                    // BroadcastToACM appends as each message's terminator.
                    data2 = data2.Trim('\0');
                    // Tracks the highest ID in the batch rather than relying on row order.
                    long currentEventID = Convert.ToInt64(row["ID"]);
                    if (lastEventIndex < currentEventID)
                        lastEventIndex = currentEventID;
                    // Layout is event code|time|address||data|data2|row ID|, with the fourth field
                    // always empty. Code RO001, address 5.1.0.R1, data 12345, empty data2 and row
                    // 88 give "RO001|<time>|5.1.0.R1||12345||88|".
                    string command = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", eventID, trueTime.ToString("MMM dd, yyyy HH:mm:ss:fff"), address, "", data1, data2, currentEventID);
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " PollDatabaseForEvents Sending data : " + command);

                    //PreBuffer Picture for new users
                    if (ACCESS_EVENT.Contains(eventID.ToUpper()))
                    {
                        // Takes the first buffered person whose credential list contains the
                        // event's Data text. A snapshot list is searched, so the buffer itself is
                        // not enumerated.
                        Personnel buffPerson = _personnelBuffer.Values.ToList().FirstOrDefault(p => p.Credentials.Contains(data1.ToString()));
                        if (buffPerson != null)
                        {
                            // A person's photo is pushed at most once until the next disconnect.
                            // The ID is recorded even when nothing was fetched, so people with no
                            // photo file, or whose photo is already cached, are not checked again.
                            if (!_sentUserPhotos.Contains(buffPerson.ID))
                            {
                                // Fetches only when a file name is set and no photo is cached yet.
                                // After fetching, the updated personnel record is broadcast ahead
                                // of the event message, so the client has the photo first.
                                if (!String.IsNullOrEmpty(buffPerson.PhotoFilename) && String.IsNullOrEmpty(buffPerson.Photo))
                                {
                                    GetPersonnelPhotoFromServer(buffPerson);
                                    BroadcastToACM(buffPerson.GetFormattedPersonnel());
                                }
                                _sentUserPhotos.Add(buffPerson.ID);
                            }
                        }

                    }
                    BroadcastToACM(command);
                }
                // Moves the cursor only when the batch had rows, since lastEventIndex starts at 0
                // and would otherwise reset it.
                if (data.Tables[0].Rows.Count > 0)
                    LastEventID = lastEventIndex;

                //Do the same validationalso for notifications
                DataSet notificationDataSet = new DataSet();
                // Reads and then deletes every Update_Personnel and Delete_Personnel notification
                // over one connection, so each notification read here is applied by this run only.
                using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
                {
                    using (OleDbCommand AccessControlCommand = new OleDbCommand())
                    {
                        using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                        {
                            AccessControlConnection.Open();
                            AccessControlCommand.Connection = AccessControlConnection;
                            AccessControlCommand.CommandText = "SELECT * FROM Notifications WHERE Command = 'Update_Personnel' OR Command = 'Delete_Personnel'";
                            da.Fill(notificationDataSet);
                            AccessControlCommand.CommandText= "Delete from Notifications WHERE command = 'Update_Personnel' OR Command = 'Delete_Personnel'";
                            AccessControlCommand.ExecuteNonQuery();
                        }
                    }
                }

                List<double> notificationIDs = new List<double>();
                foreach (DataRow row in notificationDataSet.Tables[0].Rows)
                {
                    // Record_ID is read as a double and turned into text for the buffer key, so
                    // 42.0 becomes "42", matching the ID text used when the buffer was built.
                    double id = (double)row["Record_ID"];

                    // An update reloads that one person from the database, refreshes their photo
                    // and credentials, and broadcasts the record.
                    if (((string)row["Command"]).Equals("Update_Personnel", StringComparison.InvariantCultureIgnoreCase))
                    {
                        //For Update or Insert
                        GetSinglePersonnelFromDB(id.ToString());
                    }
                    // A delete only drops the person from the buffer when present; no message is
                    // sent to clients.
                    if (((string)row["Command"]).Equals("Delete_Personnel", StringComparison.InvariantCultureIgnoreCase) && _personnelBuffer.ContainsKey(id.ToString()))
                    {
                        //For Delete
                        lock (_personnelBufferLock)
                        {
                            _personnelBuffer.Remove(id.ToString());
                        }
                    }
                }

                


            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }
            finally
            {
                // Always re-arms, as in CommandWatcher, so a database error only delays the next
                // poll by 200 ms.
                _eventPollTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - PollDatabaseForEvents Finished : IsRetrievingEvents : {_isPollingEvents} ");
            }
        }
        /// <summary>
        /// Same pattern as PollDatabaseForEvents, against the Alarms table and the LastAlarmID
        /// cursor. Here every row above the cursor is sent whether acknowledged or not, Data2 is
        /// not trimmed, no photo is pushed, and there is no notification step.
        /// </summary>
        private void PollDatabaseForAlarms(object someObject)
        {
            long lastEventIndex = 0;
            try
            {
                DataSet data = new DataSet();
                using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
                {
                    using (OleDbCommand AccessControlCommand = new OleDbCommand())
                    {
                        using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                        {
                            AccessControlConnection.Open();
                            AccessControlCommand.Connection = AccessControlConnection;
                            AccessControlCommand.CommandText = "SELECT * FROM Alarms WHERE ID > " + LastAlarmID.ToString();
                            da.Fill(data);
                        }
                    }
                }

                foreach (DataRow row in data.Tables[0].Rows)
                {
                    string eventID = (string)row["Event_ID"];
                    DateTime date = (DateTime)row["Date"];
                    string time = (string)row["Time_String"];
                    string[] splitTime = time.Split(':');
                    string address = (string)row["Address"];

                    DateTime trueTime = new DateTime(date.Year, date.Month, date.Day, int.Parse(splitTime[0]), int.Parse(splitTime[1]), int.Parse(splitTime[2]));
                    Double data1 = !row["Data"].Equals(DBNull.Value) ? Convert.ToDouble(row["Data"]) : 0;
                    string data2 = !row["Data2"].Equals(DBNull.Value) ? (string)row["Data2"] : String.Empty;
                    long currentEventID = Convert.ToInt64(row["ID"]);
                    if (lastEventIndex < currentEventID)
                        lastEventIndex = currentEventID;
                    string command = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", eventID, trueTime.ToString("MMM dd, yyyy HH:mm:ss:fff"), address, "", data1, data2, currentEventID);
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, "Data Received : " + DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + command);
                    BroadcastToACM(command);
                }
                // The cursor advances only on a non-empty batch. An exception before this line
                // means the whole batch is sent again on the next run.
                if (data.Tables[0].Rows.Count > 0)
                    LastAlarmID = lastEventIndex;

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }
            finally
            {
                _alarmPollTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
            }
        }

        #endregion

        #region [Start/Stop]
        /// <summary>
        /// Adds a VMS connection only for an unused controller ID. Connect runs before the map
        /// insert, so if it throws, the catch logs it, nothing is stored and false is returned. The
        /// video event handler is attached after the insert.
        /// </summary>
        public override bool AddVideoController(uint controllerID, string ipAddress, uint port, string username, string password)
        {
            bool success = false;
            if (!_controllers.ContainsKey(controllerID))
            {
                try
                {

                    lock (_controllerLock)
                    {

                        MilestoneVMS milestoneVms = new MilestoneVMS(controllerID, ipAddress, port, username, password);
                        milestoneVms.Connect();
                        _controllers.Add(controllerID, milestoneVms);
                        milestoneVms.EventAvailable += new ISEventHandler(HandleVideoEvent);
                        success = true;
                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
                }
            }
            return success;
        }
        /// <summary>
        /// Returns false for an unknown ID. Detaching with a new delegate still works because
        /// delegates compare equal when their target and method match, so the handler attached in
        /// AddVideoController is removed.
        /// </summary>
        public override bool RemoveController(uint controllerID)
        {
            bool success = false;
            if (_controllers.ContainsKey(controllerID))
            {
                lock (_controllerLock)
                {
                    MilestoneVMS milestoneVMS = (MilestoneVMS)_controllers[controllerID];
                    milestoneVMS.Disconnect();
                    milestoneVMS.EventAvailable -= new ISEventHandler(HandleVideoEvent);
                    _controllers.Remove(controllerID);
                    success = true;
                }
            }
            return success;
        }
        /// <summary>
        /// Asks the matching VMS connection for its cameras under the controller lock. Nothing is
        /// returned to the caller here, and an unknown ID does nothing.
        /// </summary>
        public void GetCameraList(uint controllerID)
        {
            List<Camera> cameras = new List<Camera>();
            if (_controllers.ContainsKey(controllerID))
            {
                lock (_controllerLock)
                {
                    MilestoneVMS milestoneVMS = (MilestoneVMS)_controllers[controllerID];
                    milestoneVMS.GetCameraList();
                }
            }
        }

        #endregion

        #region [Listener Start/Stop]
        /// <summary>
        /// Startup order matters: driver models and the personnel buffer are loaded first, so
        /// command handling and card lookups have data when the timers fire 5 seconds later; then
        /// the three one-shot timers are created and the client thread is started.
        /// GetPersonnelFromDB has no catch of its own, so an error there reaches the catch below
        /// before any timer or thread exists.
        /// </summary>
        public void StartACMListener()
        {
            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.CommandQueue, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Starting Milestone ACM Listener thread...");
                // running keeps ConnectedClientRunner looping; StopACMListener clears it.
                running = true;
                active = true;

                GetDriverInfo();
                GetPersonnelFromDB();

                // Callbacks are bound to the singleton, which is this same object when called
                // through Instance.
                tcb = new TimerCallback(Instance.CommandWatcher);
                eventTimerCallback = new TimerCallback(Instance.PollDatabaseForEvents);
                alarmTimerCallback = new TimerCallback(Instance.PollDatabaseForAlarms);
                _pollTimer = new Timer(tcb, null, TIMER_START_DELAY, -1);

                _eventPollTimer = new Timer(eventTimerCallback, null, TIMER_START_DELAY, -1);
                _alarmPollTimer = new Timer(alarmTimerCallback, null, TIMER_START_DELAY, -1);

                _bufferThread = new Thread(ConnectedClientRunner);

                // The connection handler is attached before the thread starts, and that thread is
                // what starts the listener, so no connection can arrive before the handler is in
                // place.
                _tcpServer.NewConnection += new ISNewSocketEventHandler(ACMNewConnection);
                _bufferThread.Start();
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }
        }
        /// <summary>
        /// Stops the listener and closes every identified client. Clearing running makes
        /// ConnectedClientRunner leave its loop after its current sleep. Unidentified sockets stay
        /// in their map.
        /// </summary>
        public void StopACMListener()
        {
            running = false;
            active = false;
            _tcpServer.Stop();

            _tcpServer.NewConnection -= new ISNewSocketEventHandler(ACMNewConnection);
            lock (_connectedACMClientsLock)
            {
                foreach (ISSocket client in _connectedACMClients.Values)
                    client.Close();
                _connectedACMClients.Clear();
            }
        }
        /// <summary>
        /// Queues one message for every identified client: the text plus a '\0' terminator, encoded
        /// as UTF-8. Sending happens later, when ConnectedClientRunner pokes each send queue every
        /// 50 ms. Sockets that have not sent RC600 get nothing, and any exception is swallowed so
        /// callers keep going.
        /// </summary>
        public void BroadcastToACM(string s)
        {
            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - BroadcastToACM Called : {s + "\0"}");
                Byte[] data = UTF8Encoding.UTF8.GetBytes(s + "\0");
                lock (_connectedACMClientsLock)
                {
                    // Copies the clients to an array before enqueueing, so the loop does not
                    // enumerate the dictionary itself.
                    var tempConnectedClients = _connectedACMClients.Values.ToArray();
                    foreach (ISSocket client in tempConnectedClients)
                    {
                        client.Enqueue(data);
                    }

                    // Stamped even when no client is connected, which also holds back the
                    // heartbeat.
                    LastSentData = DateTime.Now;

                }
            }
            catch
            {

            }
        }
        internal void SendToSingleACM(string serverID, string data)
        {
        }
        /// <summary>
        /// Sends every buffered person while holding the buffer lock for the whole loop, so buffer
        /// updates from the event poller wait until it ends. With prebuffering on, a missing photo
        /// is fetched first; a failure there is ignored and the record is still sent.
        /// </summary>
        internal void SendPersonnelData(String serverID)
        {
            lock (_personnelBufferLock)
            {
                foreach (string personnelKey in _personnelBuffer.Keys)
                {
                    Personnel person = _personnelBuffer[personnelKey];
                    if (!String.IsNullOrEmpty(person.PhotoFilename))
                    {
                        try
                        {
                            if (PrebufferPersonnelPhotos)
                                if (!String.IsNullOrEmpty(person.PhotoFilename) && String.IsNullOrEmpty(person.Photo))
                                    GetPersonnelPhotoFromServer(person);
                        }
                        catch { }
                    }
                    // Records go to all identified clients through BroadcastToACM, not only to the
                    // one that asked.
                    BroadcastToACM(person.GetFormattedPersonnel());
                }
            }
        }

        /// <summary>
        /// New sockets start unidentified, keyed by remote address. Handlers are attached and the
        /// socket is stored before BeginRead, so a logon that arrives at once can already find the
        /// socket in the unidentified map. A second socket from the same address replaces the first
        /// entry without closing it.
        /// </summary>
        private void ACMNewConnection(object sender, ISNewSocketEventArgs args)
        {
            ISSocket newSocket = args.socket;
            newSocket.DisconnectedEvent += new DisconnectedEventHandler(SocketDisconnected);
            newSocket.DataAvailable += new ISSocketDataAvailableEventHandler(ACMDataReceived);

            lock (_connectedACMClientsLock)
            {
                if (!_connectedButNotIdentified.ContainsKey(newSocket.RemoteAddress))
                    _connectedButNotIdentified.Add(newSocket.RemoteAddress, newSocket);
                else
                {
                    _connectedButNotIdentified.Remove(newSocket.RemoteAddress);
                    _connectedButNotIdentified.Add(newSocket.RemoteAddress, newSocket);
                }

                newSocket.BeginRead();
            }

        }
        /// <summary>
        /// On disconnect, removes every name mapped to this socket if the socket now reports not
        /// connected; a name already re-pointed to a newer socket is kept. Clearing _sentUserPhotos
        /// makes the next access event for each person push the photo again.
        /// </summary>
        private void SocketDisconnected(object sender)
        {
            ISSocket s = ((ISSocket)sender);

            lock (_connectedACMClientsLock)
            {
                // Clients are keyed by the name they log on with (RC600), not by their address.
                foreach (string name in _connectedACMClients.Where(c => c.Value == s && !s.Connected).Select(c => c.Key).ToList())
                    _connectedACMClients.Remove(name);
            }
            _sentUserPhotos.Clear();
        }
        /// <summary>
        /// Parses the socket's receive buffer into '\0'-terminated messages. A per-socket flag
        /// stops two threads from processing the same buffer at once: a call that finds the flag
        /// set returns and leaves the bytes for a later call.
        /// </summary>
        private void ACMDataReceived(object sender)
        {
            try
            {
                ISSocket client = (ISSocket)sender;
                lock (client.ProcessingDataLock)
                {
                    if (client.ProcessingData)
                        return;
                    else
                        client.ProcessingData = true;
                }

                try
                {

                    Byte[] dataBytes = client.ReceivedDataBuffer.ToArray();
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, "ACMDataReceived() - " + UTF8Encoding.UTF8.GetString(dataBytes));
                    // The last split piece is either empty or an unfinished message, so it is
                    // skipped and stays buffered. For example, "RC600||ACM1|\0RC000|\0RC0" gives
                    // three pieces: the first two are handled and "RC0" waits for more bytes.
                    String[] alldata = UTF8Encoding.UTF8.GetString(dataBytes).Split('\0');
                    foreach (String message in alldata.Take(alldata.Length - 1))
                    {
                        // RC600 anywhere in a message marks a logon. Its third pipe field is the
                        // client's name, so "RC600||ACM1|" identifies the socket as ACM1.
                        if (message.Contains("RC600"))
                        {
                            String[] justLogon = message.Split('|');
                            lock (_connectedACMClientsLock)
                            {
                                String uniqueACMName = justLogon[2];
                                //Check if key exists, if key exists, check if it's the right socket. update it if not
                                if (_connectedACMClients.ContainsKey(uniqueACMName) && _connectedACMClients[uniqueACMName] != client)
                                {
                                    // A known name arriving on a different socket is switched to
                                    // the new socket, and the per-client indexes loaded earlier
                                    // are kept.
                                    _connectedACMClients.Remove(uniqueACMName);
                                    _connectedACMClients.Add(uniqueACMName, client);
                                }
                                //Else add key with cached client object
                                else
                                {
                                    // Otherwise the socket moves from the unidentified map to the
                                    // named map, and its saved per-client event and alarm indexes
                                    // are loaded, or 0 when the ini has none. A repeat logon on
                                    // the same socket finds nothing unidentified and changes
                                    // nothing.
                                    String[] connectedClientsButNotIdentified = _connectedButNotIdentified.Keys.ToArray();
                                    foreach (String key in connectedClientsButNotIdentified)
                                    {
                                        if (_connectedButNotIdentified[key] == client)
                                        {
                                            _connectedButNotIdentified.Remove(key);
                                            _connectedACMClients.Add(uniqueACMName, client);
                                            String lastEvent = _iniFile.IniReadValue("LastEvent", uniqueACMName);
                                            String lastAlarm = _iniFile.IniReadValue("LastAlarm", uniqueACMName);
                                            long currentLastEventIndex = 0;
                                            long currentLastAlarmIndex = 0;
                                            long.TryParse(lastEvent, out currentLastEventIndex);
                                            long.TryParse(lastAlarm, out currentLastAlarmIndex);
                                            _sentEvents.Add(uniqueACMName, currentLastEventIndex);
                                            _sentAlarms.Add(uniqueACMName, currentLastAlarmIndex);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        //if server information has been set, process commands
                        else
                        {
                            // Every other non-empty message goes to the priority queue, under the
                            // same lock CommandWatcher dequeues with.
                            lock (_sdkCommandQueueLock)
                            {
                                if (!string.IsNullOrEmpty(message))
                                    _priorityCommandQueue.Enqueue(message);
                            }
                        }

                        //Remove the data we've already dealt with
                        lock (_connectedACMClientsLock)
                        {
                            // Drops the handled message and its terminator from the front of the
                            // buffer, which relies on messages being handled in buffer order.
                            if (!string.IsNullOrEmpty(message))
                                client.RemoveFromBuffer(0, message.Length + 1);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
                }
                finally
                {
                    // Always clears the flag, so an exception in one batch does not block later
                    // data on this socket.
                    lock (client.ProcessingDataLock)
                    {
                        client.ProcessingData = false;
                    }
                }
            }
            catch (Exception ex)
            {

                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }

        }

        #endregion

        #region [Retrieve From Database]
        /// <summary>
        /// Builds _driverLookup from the Drivers table. Rows with a NULL or zero Driver_ID, or an
        /// empty Driver_Type, are skipped, and any type other than the four constants maps to
        /// Unsupported. A Driver_ID already in the map makes Add throw; the catch logs it and the
        /// remaining rows are not read.
        /// </summary>
        internal void GetDriverInfo()
        {
            try
            {
                DataSet dsDriverInfo = new DataSet();
                DataSet dsSoftEvents = new DataSet();
                using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
                {
                    using (OleDbCommand AccessControlCommand = new OleDbCommand())
                    {
                        using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                        {
                            AccessControlConnection.Open();
                            AccessControlCommand.Connection = AccessControlConnection;
                            // The query text passes through the helper's TSQL function before use.
                            AccessControlCommand.CommandText = (String)functions.TSQL("SELECT Driver_ID, Driver_Type FROM Drivers");
                            da.Fill(dsDriverInfo);
                        }
                    }
                }

                foreach (DataRow row in dsDriverInfo.Tables[0].Rows)
                {
                    Double driverID = row["Driver_ID"] is DBNull ? 0 : Convert.ToDouble(row["Driver_ID"]);
                    String driverType = row["Driver_Type"] is DBNull ? String.Empty : (string)row["Driver_Type"];
                    if (driverID != 0 && !String.IsNullOrEmpty(driverType))
                    {
                        ControllerModel model = ControllerModel.Unsupported;
                        switch (driverType)
                        {
                            case DORVEVIA:
                                model = ControllerModel.Dorvevia;
                                break;
                            case AXIS:
                                model = ControllerModel.Axis;
                                break;
                            case HID:
                                model = ControllerModel.HID;
                                break;
                            case AZURE:
                                model = ControllerModel.Azure;
                                break;
                            default:
                                break;
                        }
                        _driverLookup.Add(driverID, model);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }

        }
        /// <summary>
        /// Loads all personnel and all credentials in two queries, then merges each person into the
        /// buffer: new IDs are added, and known IDs get their names and photo file name updated.
        /// Credentials are only appended, never removed, and each merged record is broadcast. There
        /// is no catch here, so a database error reaches the caller.
        /// </summary>
        private void GetPersonnelFromDB()
        {
            //REM: Create a personnel object with the associated properties

            StringBuilder strBuilder = new StringBuilder();

            DataSet dsPersonnel = new DataSet();
            DataSet dsCredentials = new DataSet();

            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = "SELECT ID, First_Name, Last_Name, Photo FROM Personnel";
                        da.Fill(dsPersonnel);
                    }
                }
            }
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = "SELECT Record_ID, Credential_Number, Status, Activate_Date, De_Activate_Date FROM Credentials";
                        da.Fill(dsCredentials);
                    }
                }
            }


            foreach (DataRow personRow in dsPersonnel.Tables[0].Rows)
            {
                strBuilder.Clear();
                String firstName = personRow["First_Name"] is DBNull ? String.Empty : (string)personRow["First_Name"];
                String lastName = personRow["Last_Name"] is DBNull ? String.Empty : (string)personRow["Last_Name"];
                String photoFilename = personRow["Photo"] is DBNull ? String.Empty : (string)personRow["Photo"];
                String personnelID = personRow["ID"].ToString();
                String personnelPhoto = String.Empty;
                Personnel p = null;
                lock (_personnelBufferLock)
                {
                    if (!_personnelBuffer.ContainsKey(personnelID))
                    {
                        p = new Personnel() { FirstName = firstName, LastName = lastName, ID = personnelID, PhotoFilename = photoFilename };
                        _personnelBuffer.Add(personnelID, p);
                    }
                    else
                    {
                        p = _personnelBuffer[personnelID];
                        p.FirstName = firstName;
                        p.LastName = lastName;
                        p.PhotoFilename = photoFilename;
                    }
                }

                // With prebuffering on, the photo is fetched for every person with a file name,
                // whether or not one is already cached.
                if (p.PhotoFilename != String.Empty && PrebufferPersonnelPhotos)
                    GetPersonnelPhotoFromServer(p);

                // DataTable.Select filters the credentials already loaded, e.g. "Record_ID = 42",
                // so no extra query runs per person.
                foreach (DataRow row in dsCredentials.Tables[0].Select("Record_ID = " + personnelID))
                {
                    if (row["Credential_Number"] != null)
                    {
                        String credentialNum = row["Credential_Number"].ToString();
                        if (!p.Credentials.Contains(credentialNum))
                            p.Credentials.Add(credentialNum);
                    }
                }
                BroadcastToACM(p.GetFormattedPersonnel());
            }
        }
        /// <summary>
        /// Reloads one person; used for Update_Personnel notifications. If no Personnel row
        /// matches, nothing is changed or sent. Unlike GetPersonnelFromDB, the credential list is
        /// rebuilt from scratch.
        /// </summary>
        private void GetSinglePersonnelFromDB(string id)
        {
            //REM: Create a personnel object with the associated properties

            StringBuilder strBuilder = new StringBuilder();

            DataSet dsPersonnel = new DataSet();
            DataSet dsCredentials = new DataSet();

            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        // OleDb binds '?' placeholders by position, so the parameter name given
                        // here is not what matches them.
                        AccessControlCommand.CommandText = "SELECT ID, First_Name, Last_Name, Photo FROM Personnel WHERE id = ?";
                        AccessControlCommand.Parameters.AddWithValue("@id", id);
                        da.Fill(dsPersonnel);
                    }
                }
            }
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = "SELECT Record_ID, Credential_Number, Status, Activate_Date, De_Activate_Date FROM Credentials WHERE record_ID = ?";
                        AccessControlCommand.Parameters.AddWithValue("@recordID", id);
                        da.Fill(dsCredentials);
                    }
                }
            }

            foreach (DataRow personRow in dsPersonnel.Tables[0].Rows)
            {
                strBuilder.Clear();
                String firstName = personRow["First_Name"] is DBNull ? String.Empty : (string)personRow["First_Name"];
                String lastName = personRow["Last_Name"] is DBNull ? String.Empty : (string)personRow["Last_Name"];
                String photoFilename = personRow["Photo"] is DBNull ? String.Empty : (string)personRow["Photo"];
                String personnelID = personRow["ID"].ToString();
                String personnelPhoto = String.Empty;
                Personnel p = null;
                lock (_personnelBufferLock)
                {
                    if (!_personnelBuffer.ContainsKey(personnelID))
                    {
                        p = new Personnel() { FirstName = firstName, LastName = lastName, ID = personnelID, PhotoFilename = photoFilename };
                        _personnelBuffer.Add(personnelID, p);
                    }
                    else
                    {
                        p = _personnelBuffer[personnelID];
                        p.FirstName = firstName;
                        p.LastName = lastName;
                        p.PhotoFilename = photoFilename;
                    }
                }

                if (!String.IsNullOrEmpty(p.PhotoFilename))
                {//Always refresh the photo when a filename is set
                    GetPersonnelPhotoFromServer(p);
                }

                // Clearing first lets credentials removed in the database disappear from the
                // record; NULL, empty and "0" numbers are left out.
                p.Credentials.Clear();
                foreach (DataRow row in dsCredentials.Tables[0].Select("Record_ID = " + personnelID))
                {
                    if (!(row["Credential_Number"] is DBNull) && !String.IsNullOrEmpty(row["Credential_Number"].ToString()) && !row["Credential_Number"].ToString().Equals("0"))
                    {
                        String credentialNum = row["Credential_Number"].ToString();
                        if (!p.Credentials.Contains(credentialNum))
                            p.Credentials.Add(credentialNum);
                    }

                }
                BroadcastToACM(p.GetFormattedPersonnel());
            }
        }
        /// <summary>
        /// Sends one RR001 row per controller, first for types 26000 and 19000, then for types
        /// starting with 1200 or 2200, and ends with RR101. Status comes from the helper for each
        /// address; controller 3 described as Main with status 1 gives
        /// "RR001|&lt;time&gt;|3|Main||1|".
        /// </summary>
        private void GetControllers()
        {
            DataSet dsControllers = new DataSet();
            int controllerStatus = 0;
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = "SELECT Address, Description, Controller_Type FROM Controllers WHERE controller_Type = 26000 OR controller_Type = 19000";
                        da.Fill(dsControllers);
                    }
                }
            }
            foreach (DataRow controllerInfo in dsControllers.Tables[0].Rows)
            {
                string controllerAddress = (string)controllerInfo["Address"];
                string controllerDescription = controllerInfo["Description"].ToString();
                controllerStatus = functions.Get_Controller_Status3(controllerAddress);
                string broadcastString = String.Format("{0}|{1}|{2}|{3}||{4}|", "RR001", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controllerAddress, controllerDescription, controllerStatus);
                BroadcastToACM(broadcastString);
            }
            //Dorvevia and Azure controllers
            dsControllers.Clear();
            // The Clear call above empties the rows but keeps the table, so this Fill loads the
            // second query into the same, now empty, Tables[0].
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = "SELECT Address, Description, Controller_Type FROM Controllers WHERE controller_Type like '1200%' or controller_type like '2200%'";
                        da.Fill(dsControllers);
                    }
                }
            }
            foreach (DataRow controllerInfo in dsControllers.Tables[0].Rows)
            {
                string controllerAddress = (string)controllerInfo["Address"];
                string controllerDescription = controllerInfo["Description"].ToString();
                controllerStatus = functions.Get_Controller_Status3(controllerAddress);
                string broadcastString = String.Format("{0}|{1}|{2}|{3}||{4}|", "RR001", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controllerAddress, controllerDescription, controllerStatus);
                BroadcastToACM(broadcastString);
            }
            BroadcastToACM(String.Format("{0}|{1}|||", "RR101", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")));
        }
        /// <summary>
        /// Sends RR002 rows for sub-controllers of type 26100 or with a type starting with 121, 191
        /// or 221, each as controller address, own address and description, then RR102. A NULL
        /// Description makes the cast throw; with no catch here, CommandWatcher logs it and RR102
        /// is not sent.
        /// </summary>
        private void GetSubControllers()
        {
            DataSet dsAxisSubControllers = new DataSet();
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, "Attempting to retrieve subcontrollers.");
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = "SELECT Address, Controller_Address, Description from Sub_Controllers WHERE sub_controller_type = '26100' OR sub_controller_type like '121%' OR sub_controller_type like '191%' OR sub_controller_type like '221%'";
                        da.Fill(dsAxisSubControllers);
                    }
                }
            }
            foreach (DataRow subController in dsAxisSubControllers.Tables[0].Rows)
            {
                string address = (string)subController["Address"];
                string description = (string)subController["Description"];
                string controllerAddress = (string)subController["Controller_Address"];
                string broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|", "RR002", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controllerAddress, address, description);
                BroadcastToACM(broadcastString);
            }

            BroadcastToACM(String.Format("{0}|{1}|||", "RR102", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")));
        }
        /// <summary>
        /// Lists readers on controller types 12000 and 22000 with their linked devices, then every
        /// non-reader device. A reader's status is contact status times 10 plus strike status, so
        /// contact 1 and strike 0 give 10. A negative sub-controller number means that input or
        /// output is not linked, and it is skipped.
        /// </summary>
        private void GetDoorsDorvevia()
        {
            int doorStatus = 0;
            DataSet dsDorveviaDoors = new DataSet();
            DataSet dsDorveviaDevices = new DataSet();
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status,Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address, Controllers.Address as ControllerAddress, Devices.Reader_Settings
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type IN (12000, 22000) AND Devices.Device_Type like '%Reader' ";
                        da.Fill(dsDorveviaDoors);
                        AccessControlCommand.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type IN (12000, 22000) AND Devices.Device_Type not like '%Reader' ";
                        da.Fill(dsDorveviaDevices);
                    }
                }
            }

            foreach (DataRow doorRow in dsDorveviaDoors.Tables[0].Rows)
            {
                List<String> devicesToCheck = new List<string>();
                string subControllerAddress = (string)doorRow["Sub_Controller_Address"];
                string deviceAddress = (string)doorRow["Address"];
                string description = (string)doorRow["Description"];
                string broadcastString = null;
                // The portal address is the reader address with every R turned into D, so "5.1.R1"
                // becomes "5.1.D1".
                string portalAddress = deviceAddress.Replace("R", "D");
                string deviceToCheck = string.Empty;
                string strikeToCheck = string.Empty;
                doorStatus = 0;

                if (!((int)doorRow["Door_Contact_Sub_Controller"] < 0))
                {
                    // Linked input addresses are built as controller.sub.I<n> and outputs as
                    // controller.sub.O<n>; controller 5, sub 2, input 3 gives "5.2.I3".
                    deviceToCheck = String.Format("{0}.{1}.I{2}", doorRow["ControllerAddress"], doorRow["Door_Contact_Sub_Controller"], doorRow["Door_Contact_Address"]);
                    devicesToCheck.Add(deviceToCheck);
                    doorStatus = functions.Get_Dev_Status(deviceToCheck) * 10;
                }
                if (!((int)doorRow["Door_Strike_Sub_Controller"] < 0))
                {
                    strikeToCheck = String.Format("{0}.{1}.O{2}", doorRow["ControllerAddress"], doorRow["Door_Strike_Sub_Controller"], doorRow["Door_Strike_Address"]);
                    devicesToCheck.Add(strikeToCheck);
                    doorStatus += functions.Get_Dev_Status(strikeToCheck);
                }
                if (!((int)doorRow["REX1_Sub_Controller"] < 0))
                    devicesToCheck.Add(String.Format("{0}.{1}.I{2}", doorRow["ControllerAddress"], doorRow["REX1_Sub_Controller"], doorRow["REX1_Address"]));
                if (!((int)doorRow["REX2_Sub_Controller"] < 0))
                    devicesToCheck.Add(String.Format("{0}.{1}.I{2}", doorRow["ControllerAddress"], doorRow["REX2_Sub_Controller"], doorRow["REX2_Address"]));

                // Each reader is sent twice, once under its portal address and once under its own
                // address, both with the same status and with the portal address in the last
                // field.
                broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, portalAddress, description, doorStatus, portalAddress);
                BroadcastToACM(broadcastString);

                //--Hack to get the device
                //--Because Axis and HID driver has a D1 on the db, but on the active string it has an R1, we had to create a hack
                //--because of time constraints
                broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, deviceAddress, description, doorStatus, portalAddress);
                BroadcastToACM(broadcastString);

                // Each linked device found among the non-reader rows is sent with its own status
                // and the reader's portal address, so the client can group it with the door.
                foreach (String device in devicesToCheck)
                {
                    DataRow deviceRow = dsDorveviaDevices.Tables[0].Select(String.Format("Address = '{0}'", device)).FirstOrDefault();
                    if (deviceRow != null)
                    {
                        doorStatus = functions.Get_Dev_Status((string)deviceRow["Address"]);

                        BroadcastToACM(String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), deviceRow["Sub_Controller_Address"], deviceRow["Address"], deviceRow["Description"], doorStatus, portalAddress));
                    }
                }
            }
            // Then every non-reader device is sent again with an empty portal field, so linked
            // devices reach the client twice.
            foreach (DataRow deviceRow in dsDorveviaDevices.Tables[0].Rows)
            {
                if (deviceRow != null)
                {
                    doorStatus = functions.Get_Dev_Status((string)deviceRow["Address"]);

                    BroadcastToACM(String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), deviceRow["Sub_Controller_Address"], deviceRow["Address"], deviceRow["Description"], doorStatus, ""));
                }
            }
        }
        /// <summary>
        /// Lists Axis devices. Addresses containing D or R are treated as doors or readers;
        /// everything else is a plain device, sent with an empty portal. Door status is remapped
        /// from 100, 101 and 999 to 0, 1 and 9, then the status of the input with the same number
        /// is added times 10, so "2.1.D1" at 101 with "2.1.I1" at 1 gives 11.
        /// </summary>
        private void GetDoorsAxis()
        {
            DataSet dsAxisDoors = new DataSet();
            DataSet dsAxisDevices = new DataSet();
            int doorStatus = 0;
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = @"select Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Controllers.Dialect from Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 26000 AND (Devices.Address like '%D%' OR Devices.Address like '%R%')";
                        da.Fill(dsAxisDoors);
                        AccessControlCommand.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 26000 AND (Devices.Address not like '%D%' AND Devices.Address not like '%R%') ";
                        da.Fill(dsAxisDevices);

                        foreach (DataRow doorRow in dsAxisDoors.Tables[0].Rows)
                        {
                            string subControllerAddress = (string)doorRow["Sub_Controller_Address"];
                            string deviceAddress = (string)doorRow["Address"];
                            string description = (string)doorRow["Description"];
                            doorStatus = functions.Get_Dev_Status(deviceAddress);
                            String broadcastString = null;
                            double dialect = Convert.ToDouble(doorRow["Dialect"]);
                            string portalAddress = deviceAddress.Replace("R", "D");

                            if (deviceAddress.Contains("D"))
                            {
                                switch (doorStatus)
                                {
                                    case 100:
                                        doorStatus = 0;
                                        break;
                                    case 101:
                                        doorStatus = 1;
                                        break;
                                    case 999:
                                        doorStatus = 9;
                                        break;
                                    default:
                                        break;
                                }
                                int correspondingContactStatus = functions.Get_Dev_Status(deviceAddress.Replace('D', 'I'));
                                doorStatus = (correspondingContactStatus * 10) + doorStatus;
                            }

                            // Dialect filters what is sent. Dialect 0 sends only addresses ending
                            // in 1. Dialect 1 also sends R2 addresses with their portal mapped
                            // from D2 to D1, so "2.1.R2" points at "2.1.D1". Any other dialect
                            // sends every door and reader. Rows that produce no text are skipped.
                            if (dialect == 0)
                            {
                                if (deviceAddress.EndsWith("1"))
                                    broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, deviceAddress, description, doorStatus, portalAddress);
                            }
                            else if (dialect == 1)
                            {
                                if (deviceAddress.EndsWith("1"))
                                    broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, deviceAddress, description, doorStatus, portalAddress);
                                else if (deviceAddress.EndsWith("R2"))
                                {
                                    portalAddress = portalAddress.Replace("D2", "D1");
                                    broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, deviceAddress, description, doorStatus, portalAddress);
                                }
                            }
                            else
                                broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, deviceAddress, description, doorStatus, portalAddress);

                            if (!String.IsNullOrEmpty(broadcastString))
                                BroadcastToACM(broadcastString);
                        }

                        foreach (DataRow deviceRow in dsAxisDevices.Tables[0].Rows)
                        {
                            if (deviceRow != null)
                            {
                                doorStatus = functions.Get_Dev_Status((string)deviceRow["Address"]);
                                BroadcastToACM(String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), deviceRow["Sub_Controller_Address"], deviceRow["Address"], deviceRow["Description"], doorStatus, ""));
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Same reader and linked-device logic as GetDoorsDorvevia, for controller type 19000, but
        /// without the final pass over all non-reader devices.
        /// </summary>
        private void GetDoorsHID()
        {
            int doorStatus = 0;
            DataSet dsHIDDoors = new DataSet();
            DataSet dsHIDDevices = new DataSet();
            using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
            {
                using (OleDbCommand AccessControlCommand = new OleDbCommand())
                {
                    using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                    {
                        AccessControlConnection.Open();
                        AccessControlCommand.Connection = AccessControlConnection;
                        AccessControlCommand.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status,Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address, Controllers.Address as ControllerAddress, Devices.Reader_Settings
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 19000 AND Devices.Device_Type like '%Reader' ";
                        da.Fill(dsHIDDoors);
                        AccessControlCommand.CommandText = @"SELECT Devices.Address, Devices.Sub_Controller_Address, Devices.Description, Devices.status, Devices.Door_Strike_Sub_Controller, Devices.Door_Strike_Address,
                                        Devices.Door_Contact_Sub_Controller, Devices.Door_Contact_Address, REX1_Sub_Controller, REX1_Address, REX2_Sub_Controller, REX2_Address
                                        FROM Devices 
	                                    join Sub_Controllers on Devices.Sub_Controller_Address = Sub_Controllers.Address
	                                    join Controllers on Sub_Controllers.Controller_Address = Controllers.Address
	                                    WHERE Controllers.Controller_Type = 19000 AND Devices.Device_Type not like '%Reader' ";
                        da.Fill(dsHIDDevices);
                    }
                }
            }

            foreach (DataRow doorRow in dsHIDDoors.Tables[0].Rows)
            {
                List<String> devicesToCheck = new List<string>();
                string subControllerAddress = (string)doorRow["Sub_Controller_Address"];
                string deviceAddress = (string)doorRow["Address"];
                string description = (string)doorRow["Description"];
                string broadcastString = null;
                string portalAddress = deviceAddress.Replace("R", "D");
                string deviceToCheck = string.Empty;
                string strikeToCheck = string.Empty;
                doorStatus = 0;

                if (!((int)doorRow["Door_Contact_Sub_Controller"] < 0))
                {
                    deviceToCheck = String.Format("{0}.{1}.I{2}", doorRow["ControllerAddress"], doorRow["Door_Contact_Sub_Controller"], doorRow["Door_Contact_Address"]);
                    devicesToCheck.Add(deviceToCheck);
                    doorStatus = functions.Get_Dev_Status(deviceToCheck) * 10;
                }
                if (!((int)doorRow["Door_Strike_Sub_Controller"] < 0))
                {
                    strikeToCheck = String.Format("{0}.{1}.O{2}", doorRow["ControllerAddress"], doorRow["Door_Strike_Sub_Controller"], doorRow["Door_Strike_Address"]);
                    devicesToCheck.Add(strikeToCheck);
                    doorStatus += functions.Get_Dev_Status(strikeToCheck);
                }
                if (!((int)doorRow["REX1_Sub_Controller"] < 0))
                    devicesToCheck.Add(String.Format("{0}.{1}.I{2}", doorRow["ControllerAddress"], doorRow["REX1_Sub_Controller"], doorRow["REX1_Address"]));
                if (!((int)doorRow["REX2_Sub_Controller"] < 0))
                    devicesToCheck.Add(String.Format("{0}.{1}.I{2}", doorRow["ControllerAddress"], doorRow["REX2_Sub_Controller"], doorRow["REX2_Address"]));

                broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, portalAddress, description, doorStatus, portalAddress);
                BroadcastToACM(broadcastString);

                //--Hack to get the device
                //--Because Axis and HID driver has a D1 on the db, but on the active string it has an R1, we had to create a hack
                //--because of time constraints
                broadcastString = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), subControllerAddress, deviceAddress, description, doorStatus, portalAddress);
                BroadcastToACM(broadcastString);

                foreach (String device in devicesToCheck)
                {
                    DataRow deviceRow = dsHIDDevices.Tables[0].Select(String.Format("Address = '{0}'", device)).FirstOrDefault();
                    if (deviceRow != null)
                    {
                        doorStatus = functions.Get_Dev_Status((string)deviceRow["Address"]);

                        BroadcastToACM(String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|", "RR003", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), deviceRow["Sub_Controller_Address"], deviceRow["Address"], deviceRow["Description"], doorStatus, portalAddress));
                    }
                }
            }
        }
        /// <summary>
        /// Terminator for the door listing, sent once after all three door methods.
        /// </summary>
        private void FinishGetDoors()
        {
            BroadcastToACM(String.Format("{0}|{1}|||", "RR103", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")));
        }
        /// <summary>
        /// Reads events with an ID strictly between the given start and the current cursor, and
        /// builds each message in the poller's layout without the trailing pipe; the messages are
        /// only written to the trace log. Here the time comes from a Time column read as DateTime
        /// rather than from Time_String.
        /// </summary>
        private void GetEventsForSingleACM(long startEventID, long startalarmID, String server)
        {
            try
            {

                DataSet currentEvents = new DataSet();
                using (OleDbConnection AccessControlConnection = new OleDbConnection(AccessControlConnString))
                {
                    using (OleDbCommand AccessControlCommand = new OleDbCommand())
                    {
                        using (OleDbDataAdapter da = new OleDbDataAdapter(AccessControlCommand))
                        {
                            AccessControlConnection.Open();
                            AccessControlCommand.Connection = AccessControlConnection;
                            AccessControlCommand.CommandText = String.Format("SELECT * FROM Events WHERE ID > {0} AND ID < {1}", startEventID, LastEventID);

                            da.Fill(currentEvents);
                        }
                    }
                }

                foreach (DataRow row in currentEvents.Tables[0].Rows)
                {
                    string eventID = (string)row["Event_ID"];
                    DateTime date = (DateTime)row["Date"];
                    DateTime time = (DateTime)row["Time"];
                    string address = (string)row["Address"];
                    DateTime trueTime = new DateTime(date.Year, date.Month, date.Day, time.Hour, time.Minute, time.Second);
                    double data1 = !row["Data"].Equals(DBNull.Value) ? (double)row["Data"] : 0;
                    string data2 = !row["Data2"].Equals(DBNull.Value) ? (string)row["Data2"] : String.Empty;
                    long currentEventID = (long)row["ID"];
                    String eventDataToSend = String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}", eventID, trueTime.ToString("MMM dd, yyyy HH:mm:ss:fff"), address, "", data1, data2, currentEventID);
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, "Data Received : " + DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + eventDataToSend);
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }
        }

        #endregion

        #region [Send To Milestone]
        /// <summary>
        /// Writes a reader mode command file. The address has four dotted parts,
        /// driver.controller.sub-controller.device; "7.3.2.R2" gives driver 7, controller 3,
        /// sub-controller 2 and device number 2. The device number becomes 2*2+(2-1)=5 for Azure
        /// and Dorvevia, 2-1=1 for Axis, and "16" for HID ("0" only for device 1).
        /// </summary>
        void SetReaderMode(String address, ISReaderMode mode)
        {
            String[] deviceInfo = address.Split('.');
            double driverAddress = double.Parse(deviceInfo[0]);
            int contAddress = int.Parse(deviceInfo[1]);
            int subContAddress = int.Parse(deviceInfo[2]);
            int mAddress = int.Parse(NUMERIC.Replace(deviceInfo[3], ""));
            String tempDevAddress = String.Empty;
            String command = String.Empty;
            // Indexing the map throws for a driver not loaded by GetDriverInfo; there is no catch
            // here, so CommandWatcher logs it. Unsupported models leave the command empty.
            switch (_driverLookup[driverAddress])
            {
                case ControllerModel.Azure:
                case ControllerModel.Dorvevia:
                    tempDevAddress = (2 * subContAddress + (mAddress - 1)).ToString();
                    command = GenerateReaderCommand(contAddress, tempDevAddress, mode);
                    break;
                case ControllerModel.Axis:
                    tempDevAddress = (mAddress - 1).ToString();
                    command = GenerateReaderCommand(contAddress, tempDevAddress, mode);
                    break;
                case ControllerModel.HID:
                    tempDevAddress = mAddress == 1 ? "0" : "16";
                    command = GenerateHidReaderCommand(contAddress, subContAddress, tempDevAddress, mode);
                    break;
            }

            if (!String.IsNullOrEmpty(command))
            {

                // Each command gets its own file, named by a new GUID with the extension .cm0,
                // under RemotePath\Drivers\<driver>\Commands; driver 7 writes into
                // Drivers\7\Commands. Nothing is written when the mode has no command text.
                String commandFileName = String.Format(@"{0}\Drivers\{1}\Commands\{2}.cm0", RemotePath, deviceInfo[0], Guid.NewGuid());
                using (StreamWriter sw = new StreamWriter(commandFileName))
                {
                    sw.WriteLine(command);
                }
            }
        }
        /// <summary>
        /// Builds "308 controller device mode" with mode numbers 1 to 8: Unlocked 1, ReadCard 2,
        /// ReadPin 3, ReadAllCredentials 4, ReadCardOrPin 5, CardPlusFacility 6, Locked 7,
        /// UnlockedOnFirstCard 8. Controller 3, device 5 in ReadCardOrPin gives "308 3 5 5". Any
        /// other mode returns empty text.
        /// </summary>
        private string GenerateReaderCommand(int controllerAddress, String deviceAddress, ISReaderMode mode)
        {
            string commandString = string.Empty;

            switch (mode)
            {
                case ISReaderMode.Unlocked:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 1);
                    break;
                case ISReaderMode.ReadCard:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 2);
                    break;
                case ISReaderMode.ReadPin:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 3);
                    break;
                case ISReaderMode.ReadAllCredentials:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 4);
                    break;
                case ISReaderMode.ReadCardOrPin:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 5);
                    break;
                case ISReaderMode.CardPlusFacility:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 6);
                    break;
                case ISReaderMode.Locked:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 7);
                    break;
                case ISReaderMode.UnlockedOnFirstCard:
                    commandString = String.Format("308 {0} {1} {2}", controllerAddress, deviceAddress, 8);
                    break;
            }

            return commandString;
        }
        /// <summary>
        /// HID has only two modes here: ReadCardOrPin ends the 307 command with 0 and ReadCard ends
        /// it with 1, e.g. "307 3 2 16 1". Every other mode returns empty text, so SetReaderMode
        /// writes no file for it.
        /// </summary>
        private string GenerateHidReaderCommand(int controllerAddress, int subcontrollerAddress, String deviceAddress, ISReaderMode mode)
        {
            //307 controlleraddress HID_addr reader_addr unlock_time output (0 or 1)

            string commandString = string.Empty;

            switch (mode)
            {
                case ISReaderMode.ReadCardOrPin:
                    commandString = String.Format("307 {0} {1} {2} {3}", controllerAddress, subcontrollerAddress, deviceAddress, 0);
                    break;
                case ISReaderMode.ReadCard:
                    commandString = String.Format("307 {0} {1} {2} {3}", controllerAddress, subcontrollerAddress, deviceAddress, 1);
                    break;
            }

            return commandString;
        }
        /// <summary>
        /// Same address parsing as SetReaderMode, but an unknown driver falls back to Unsupported
        /// through TryGetValue, and every error is caught and logged here. For "7.3.2.R2" the
        /// commands are "311 3 5" for Azure and Dorvevia, "311 3 1" for Axis, and "307 3 2 16 2"
        /// for HID.
        /// </summary>
        private void MomentaryUnlock(String address)
        {
            try
            {
                String[] deviceInfo = address.Split('.');
                double driverAddress = double.Parse(deviceInfo[0]);
                int contAddress =     int.Parse(deviceInfo[1]);//controller address
                int subContAddress =  int.Parse(deviceInfo[2]);//subcontroller address
                int mAddress =        int.Parse(NUMERIC.Replace(deviceInfo[3], ""));
                String tempDevAddress = String.Empty;
                String command = String.Empty;

                //Because the driver doesn't always add a driver type, we should
                //instead search the Driver ID.
                ControllerModel controllerModel = ControllerModel.Unsupported;
                _driverLookup.TryGetValue(driverAddress, out controllerModel);

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, String.Format("Attempting to parse command: DriverAddress = {0}; DriverModel={4}; Controller = {1}; Subcontroller = {2}; TempDeviceAddress = {3}",
                    driverAddress,
                    contAddress,
                    subContAddress,
                    mAddress,
                    controllerModel));

                switch (controllerModel)
                {
                    case ControllerModel.Azure:
                    case ControllerModel.Dorvevia:
                        //311 controller_addr mr_addr
                        tempDevAddress = (2 * subContAddress + (mAddress - 1)).ToString();
                        command = String.Format("311 {0} {1}", contAddress, tempDevAddress);
                        break;
                    case ControllerModel.Axis:
                        //311 controller_addr mr_addr
                        tempDevAddress = (mAddress - 1).ToString();
                        command = String.Format("311 {0} {1}", contAddress, tempDevAddress);
                        break;
                    case ControllerModel.HID:
                        //307 controlleraddress HID_addr reader_addr unlock_time output (0 or 1)
                        tempDevAddress = mAddress == 1 ? "0" : "16";
                        command = String.Format("307 {0} {1} {2} {3}", contAddress,subContAddress, tempDevAddress, 2);
                        break;
                }

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE,String.Format("Command is : {0}", command));

                if (!String.IsNullOrEmpty(command))
                {

                    String commandFileName = String.Format(@"{0}\Drivers\{1}\Commands\{2}.cm0", RemotePath, deviceInfo[0], Guid.NewGuid());
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE,String.Format("Attempting to write Command to : {0}", commandFileName));
                    using (StreamWriter sw = new StreamWriter(commandFileName))
                    {
                        sw.WriteLine(command);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
            }

        }

        #endregion

        #region [Photo Retrieval]
        /// <summary>
        /// Loads the photo blob whose file column matches the person's PhotoFilename, scales it to
        /// PhotoWidth by PhotoHeight with ISImage.ScaleToFixedSize, re-encodes it as JPEG and
        /// stores the base64 text in Photo. With no row or a NULL blob, Photo is left as it was.
        /// Errors are logged with the person's ID and not rethrown, so callers keep going.
        /// </summary>
        private void GetPersonnelPhotoFromServer(Personnel p)
        {
            try
            {
                string encodedString = string.Empty;
                if (p.PhotoFilename != String.Empty)
                {
                    using (OleDbConnection conn = new OleDbConnection(AccessControlConnString))
                    {
                        using (OleDbCommand c = new OleDbCommand())
                        {
                            conn.Open();
                            c.Connection = conn;
                            c.CommandText = "SELECT BLOBData from personnel_photos where [file] = ?";
                            c.Parameters.AddWithValue("@file", p.PhotoFilename);

                            var dataObject = c.ExecuteScalar();
                            if (dataObject != null && dataObject != DBNull.Value)
                            {
                                byte[] buffer = (byte[])c.ExecuteScalar();
                                using (MemoryStream ms = new MemoryStream(buffer))
                                {
                                    Image img = ISImage.ScaleToFixedSize(Image.FromStream(ms), PhotoWidth, PhotoHeight);

                                    MemoryStream msNew = new MemoryStream();
                                    img.Save(msNew, ImageFormat.Jpeg);

                                    encodedString = Convert.ToBase64String(msNew.ToArray());
                                    p.Photo = encodedString;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(
                    ISLoggingLevel.Exceptions
                    , "GetPersonnelPhotoFromServer()"
                    , String.Format("Could not retrieve personnel photo for User ID :{0}", p.ID)
                    , ex);
            }
        }


        #endregion

        #region [Background Thread]
        /// <summary>
        /// Background loop: every 50 ms while running, starts the TCP listener if it is not up,
        /// then pokes the send queue of each identified client, so messages queued by
        /// BroadcastToACM get sent. Errors are logged and the loop continues.
        /// </summary>
        private void ConnectedClientRunner()
        {
            while (running)
            {
                if (!_tcpServer.ListenerRunning)
                {
                    _tcpServer.Start();
                }
                try
                {
                    lock (_connectedACMClientsLock)
                    {
                        ISSocket[] routingClients = _connectedACMClients.Values.ToArray();
                        foreach (ISSocket routingClient in routingClients)
                        {
                            routingClient.PokeSendQueue();
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Exceptions, ex);
                }
                Thread.Sleep(50);
            }
        }
        #endregion

        #endregion

        /// <summary>
        /// Closes the two named connections opened by the constructor by calling Init_CXN with flag
        /// 0, drops the helper, then marks the object disposed.
        /// </summary>
        public void Dispose()
        {
            functions.Init_CXN("access", 0, 0);
            functions.Init_CXN("hardware", 0, 0);
            functions = null;
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only records that disposal happened; the _disposed check makes repeated calls through
        /// this overload do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
                return;

            if (disposing)
            {
            }

            _disposed = true;
        }
        /// <summary>
        /// The finalizer path passes false, which does not touch the helper library.
        /// </summary>
        ~MilestoneVideoManager()
        {
            Dispose(false);
        }
    }

}
