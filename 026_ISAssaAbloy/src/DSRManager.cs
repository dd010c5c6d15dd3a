/*
 * Manages a set of DSR controllers of version 7 or 8 through one shared instance. The public
 * command methods wrap each request in an ISCommand and put it on CommandQueue; a watcher thread
 * started by Start moves one command per pass into the owning controller's queue and starts a
 * background task for each controller that reports pending work. The same thread starts an
 * HttpListener on CallbackPort that takes SOAP callbacks. Each event or access-point update is
 * handed to the controller that holds the named lock, and a SOAP acknowledgement is sent back.
 * Card formats read from an XML file beside the ini file are given to every controller as it is
 * added.
 */
using IS2000Common;
using IS2000Common.AccessControl;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using IS2000Common.Network;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace ISAssaAbloy
{
    /// <summary>
    /// AssaAbloy Manager class
    /// 
    /// This class handles multiple controllers and starts a thread for each controller.
    /// The controller object holds the information about the IP Address, message buffers and commands for a controller in the system.
    /// A thread is spawned for each controller and waits for commands that are entered into the controller.
    /// </summary>   
    public class DSRManager : ControllerManager
    {
        #region FIELDS
        /// <summary>
        /// Built by the static initializer; the constructor is private, so Instance is the only way
        /// to reach the manager, and the ini file is read once when the type is first used.
        /// </summary>
        private static readonly DSRManager _instance = new DSRManager();

        /// <summary>
        /// Joined to _iniFile.DirectoryPath by plain string concatenation in Start to form the path
        /// passed to LoadCardFormats.
        /// </summary>
        private static readonly string DSR_CARD_FORMAT = "dsrCardFormats.xml";
        private HttpListener _callbackListener;
        /// <summary>
        /// Keyed by the socket's remote address. NewCallbackConnection and SocketDisconnected
        /// change it only while holding _connectedCallbackLock, and an address holds at most one
        /// socket.
        /// </summary>
        private Dictionary<string, ISSocket> _callbackConnections = new Dictionary<string, ISSocket>();
        /// <summary>
        /// Assigned in the constructor. Start reads its DirectoryPath to locate the card format
        /// file.
        /// </summary>
        private static ISINIFile _iniFile;
        #endregion FIELDS

        #region PROPERTIES
        /// <summary>
        /// Passed to every controller built by AddController and used once in Start to form the
        /// listener prefix, so a change made after Start does not move the listener. AddController
        /// turns a value of 0 back into 9000.
        /// </summary>
        public int CallbackPort { get; set; } = 9000;

        /// <summary>
        /// Handed unchanged to each new controller's constructor; this class does nothing else with
        /// it.
        /// </summary>
        public string CallbackUrl { get; set; } = string.Empty;

        /// <summary>
        /// Serializes every read and write of _callbackConnections between the connect and
        /// disconnect handlers.
        /// </summary>
        private object _connectedCallbackLock = new object();

        /// <summary>
        /// The hand-off point between caller threads and the watcher thread. Callers enqueue under
        /// _commandLock, and CommandWatcher dequeues at most one command per 50 ms pass.
        /// </summary>
        private ConcurrentQueue<ISCommand> CommandQueue { get; set; } = new ConcurrentQueue<ISCommand>();

        /// <summary>
        /// Static and created once in the constructor. LoadCardFormats appends to it and never
        /// clears it, so a second load adds each format again. AddController assigns it to every
        /// controller.
        /// </summary>
        private static List<AssaDecodeFormat> DriverCardFormats { get; set; }

        /// <summary>
        /// Read from the "ParseRealtime" key in the constructor. It is true when the key is missing
        /// or empty, and false when the key holds text that bool.TryParse rejects.
        /// </summary>
        public bool ParseRealtime { get; set; }

        /// <summary>
        /// Read from the "AlwaysDecode" key. It is false unless the key parses as true.
        /// </summary>
        public bool AlwaysDecode { get; set; }

        /// <summary>
        /// Read from the "GetAuditOnLogRetrievedWifi" key. It is false unless the key parses as
        /// true.
        /// </summary>
        public bool GetAuditForWifi { get; set; }

        public static DSRManager Instance
        {
            get
            {
                return _instance;
            }
        }

        /// <summary>
        /// Stays false until CommandWatcher has started the listener. It turns false again after
        /// Stop.
        /// </summary>
        public bool CallbackPortActive
        {
            get { return _callbackListener.IsListening; }
        }
        #endregion PROPERTIES
   
        #region METHODS
        private DSRManager()
            : base()
        {
            // The listener is created here without prefixes; Start adds the only prefix before the
            // watcher thread can start it.
            _callbackListener = new HttpListener();
            _callbackConnections = new Dictionary<string, ISSocket>();
            DriverCardFormats = new List<AssaDecodeFormat>();

            try
            {
                // Runs before the ini file is opened. If it or any later step throws, the empty
                // catch swallows the error. Any flag not yet assigned then keeps its C# default of
                // false, so ParseRealtime can end up false even though its ini default is true.
                EnableSelfSignedCertificate();
             
                _iniFile = new ISINIFile(DSRController.DSR_INI_FILE);
                string sParse = _iniFile.IniReadValue("DSRManager", "ParseRealtime");
                string sGetAudit = _iniFile.IniReadValue("DSRManager", "GetAuditOnLogRetrievedWifi");
                string sDecode = _iniFile.IniReadValue("DSRManager", "AlwaysDecode");
                // bool.TryParse writes false to its out argument when parsing fails. So "True"
                // gives true, a missing key keeps the default true, and "yes" gives false rather
                // than the default.
                bool bValue = true;
                if (!string.IsNullOrEmpty(sParse))
                {
                    bool.TryParse(sParse, out bValue);
                }
                ParseRealtime = bValue;

                // Reset before each key, so a value parsed for an earlier key cannot carry into
                // this one when the key is missing.
                bValue = false;
                if(!string.IsNullOrEmpty(sDecode))
                {
                    bool.TryParse(sDecode, out bValue);
                }
                AlwaysDecode = bValue;

                bValue = false;
                if(!string.IsNullOrEmpty(sGetAudit))
                {
                    bool.TryParse(sGetAudit, out bValue);
                }
                GetAuditForWifi = bValue;

            }
            catch
            {

            }
        }

        /// <summary>
        /// Card formats are loaded before the thread starts. The listener prefix is added before
        /// watcherThread.Start, so the watcher's first call to _callbackListener.Start already has
        /// a prefix to bind.
        /// </summary>
        public override void Start()
        {
            LoadCardFormats(_iniFile.DirectoryPath + DSR_CARD_FORMAT);

            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DebugBasic, "Starting AssaAbloyManager thread...");
            running = true;
            watcherThread = new Thread(this.CommandWatcher);
            _callbackListener.Prefixes.Add(string.Format("http://+:{0}/", CallbackPort));
            watcherThread.Start();
        }

        /// <summary>
        /// Each controller is stopped first, then the base class, then the listener. The cast to
        /// DSRController matches how AddController fills _webControllers.
        /// </summary>
        public override void Stop()
        {
            foreach(WebController client in _webControllers.Values)
            {
                ((DSRController)client).Stop();
            }

            base.Stop();

            _callbackListener.Stop();
        }

        /// <summary>
        /// The base-class overload builds a version 8 controller with SSL and WS-Security both off.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID)
        {
            return AddController(ipAddress, port, controllerID, false, false, DsrType.Version8);
        }

        /// <summary>
        /// Returns false and changes nothing when the ID is already registered. Otherwise it builds
        /// the controller for the chosen DSR version, subscribes the manager to its events,
        /// registers it and gives it the card formats.
        /// </summary>
        public bool AddController(string ipAddress, int port, uint controllerID, bool ssl, bool wsSecurity, DsrType serverType)
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.MethodTime, 
                string.Format("{0} - AddController Called - ControllerId = [{1}]", 
                DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), controllerID));

            bool retValue = false;

            // This runs before the controller is built, so a caller who set CallbackPort to 0 gets
            // 9000 both in the controller and in a listener prefix added later by Start.
            if(CallbackPort == 0)
            {
                CallbackPort = 9000;
            }

            if (_webControllers.ContainsKey(controllerID) == false)
            {
                DSRController dsr = null;

                switch(serverType)
                {
                    case DsrType.Version7:
                        DSR7Controller dsr7 = new DSR7Controller(controllerID, ipAddress, port, CallbackPort, wsSecurity, CallbackUrl);
                        // Events raised by the controller reach HandleControllerEvent, the same
                        // path RemoveController uses for its offline event.
                        dsr7.EventAvailable += HandleControllerEvent;
                        dsr = dsr7;
                        break;
                    case DsrType.Version8:
                        DSR8Controller dsr8 = new DSR8Controller(controllerID, ipAddress, port, CallbackPort, ssl, wsSecurity, CallbackUrl);
                        dsr8.EventAvailable += HandleControllerEvent;
                        dsr = dsr8;
                        break;
                    default:
                        break;
                }
         
                // The controller is registered before it gets its card formats. Both steps run on
                // the caller's thread.
                _webControllers.Add(controllerID, dsr);
                dsr.CardFormats = DriverCardFormats;
                retValue = true;
            }

            return retValue;
        }

        /// <summary>
        /// Returns true when the ID is unknown as well, and returns false only when a step throws.
        /// The controller is stopped first, and then a synthetic DeleteController message is raised
        /// while the controller is still registered. Only after that is it removed from
        /// _webControllers.
        /// </summary>
        public override bool RemoveController(uint controllerID)
        {
            bool retValue = true;

            try
            {
                if (_webControllers.ContainsKey(controllerID))
                {
                    DSRController client = (DSRController)_webControllers[controllerID];
                    client.Stop();

                    //Add offline event
                    ISMessage message = new ISMessage();

                    message.ControllerID = controllerID;
                    message.CommandType = ISCommandType.DeleteController;
                    message.IPAddress = client.Address;
                    message.PointType = ISPoint.Controller;
                    // The event text is pipe-separated: the code PO003, the current time, the
                    // controller ID, the word CONTROLLER, and three empty trailing fields.
                    message.results.Add("event0", "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + controllerID.ToString() + "|CONTROLLER|||");

                    // The manager itself is the sender, and the message goes through the same
                    // handler that controller events use.
                    HandleControllerEvent(this, new ISMessageArgs() { message = message });

                    _webControllers.Remove(controllerID);

                }
            }
            catch
            {
                retValue = false;
            }


            return retValue;
        }

        /// <summary>
        /// Every queuing method below has the same shape. An unknown controller ID is ignored
        /// without any error. A known ID gets a command carrying the controller's address and 0 as
        /// the second constructor argument, which the watcher thread later routes by ControllerID.
        /// </summary>
        public void GetControllerInfo(uint controllerID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.TestCommand;
                command.IPAddress = client.Address;

                // CommandQueue is already a concurrent queue. The lock also serializes this
                // enqueue with any other code that holds _commandLock.
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }
        /// <summary>
        /// Add or Modify Time Schedules
        /// </summary>
        /// <param name="controllerID">Controller ID</param>
        /// <param name="pointID">MUST BE ZERO</param>
        /// <param name="timeSchedules">time schedule object</param>
        public override void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.AddOrModifyTimeSchedule;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("TimeSchedules", timeSchedules);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Remove Time Schedule
        /// </summary>
        /// <param name="controllerID">Controller ID</param>
        /// <param name="pointID">MUST BE ZERO</param>
        /// <param name="timeSchedules">time schedule object</param>
        public override void RemoveTimeSchedule(uint controllerID, ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.RemoveTimeSchedule;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("TimeSchedules", timeSchedules);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Remove Access Level
        /// </summary>
        /// <param name="controllerID">Controller ID</param>
        /// <param name="accessLevels">Access Level List</param>
        public void RemoveAccessLevel(uint controllerID, List<ISAccessLevel> accessLevels)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.RemoveAccessLevel;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("AccessLevels", accessLevels);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Reload Doors
        /// </summary>
        /// <param name="controllerID">Controller ID</param>
        /// <param name="doorIDs">Door ID List</param>
        public void ReloadDoor(uint controllerID, List<string> doorIDs)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.ReloadDoor;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("Doors", doorIDs);
                    CommandQueue.Enqueue(command);
                }
            }
        }
        
        /// <summary>
        /// The parameter is added before the lock is taken. This makes no difference, because the
        /// command is not visible to other threads until it is enqueued.
        /// </summary>
        public override void AddOrModifyUser(uint controllerID, List<ISUser> user)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.AddOrModifyUser;
                command.IPAddress = client.Address;
                command.Parameters.Add("UserList", user);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Same payload key as AddOrModifyUser ("UserList"); only the command type FullDownloadUser
        /// tells the two apart.
        /// </summary>
        public void FullDownloadUsers(uint controllerID, List<ISUser> user)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.FullDownloadUser;
                command.IPAddress = client.Address;
                command.Parameters.Add("UserList", user);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Carries one user, not a list, under "UserToRemove".
        /// </summary>
        public override void RemoveUser(uint controllerID, ISUser user)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.RemoveUser;
                command.IPAddress = client.Address;
                command.Parameters.Add("UserToRemove", user);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Carries the same "TimeSchedules" payload as the incremental method, with command type
        /// FullDownloadTimeschedule.
        /// </summary>
        public void FullDownloadTimeschedule(uint controllerID, List<ISTimeSchedule> timeSchedules)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.FullDownloadTimeschedule;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("TimeSchedules", timeSchedules);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Queues command type BulkAddOrModifyAccessLevel, so the whole list goes to the controller
        /// as one command.
        /// </summary>
        public void AddOrModifyAccessLevel(uint controllerID, List<ISAccessLevel> accessLevels)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.BulkAddOrModifyAccessLevel;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("AccessLevels", accessLevels);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Carries the same "AccessLevels" payload as the add-or-modify method, with command type
        /// FullDownloadAccessLevel.
        /// </summary>
        public void FullDownloadAccessLevel(uint controllerID, List<ISAccessLevel> accessLevels)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.FullDownloadAccessLevel;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("AccessLevels", accessLevels);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Carries a single door ID under "DoorID".
        /// </summary>
        public void RemoveDoor(uint controllerID, string doorID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.RemoveDoor;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("DoorID", doorID);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Builds the same command as SetCustomConfiguration: type UpdateLockSettings with "DoorID"
        /// and "LockSettings". Only the order in which the two parameters are added differs.
        /// </summary>
        public void UpdateLockSettings(uint controllerID, string doorID, AssaLockSettings settings)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.UpdateLockSettings;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    command.Parameters.Add("DoorID", doorID);
                    command.Parameters.Add("LockSettings", settings);
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Also queued from NotificationReceived for every controller when an update names a lock
        /// that no controller knows.
        /// </summary>
        public void GetDoorList(uint controllerID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.GetDoorList;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Queues command type ConfirmLock and writes a debug log line after enqueueing. The log
        /// line does not mean the lock was confirmed.
        /// </summary>
        public void ConfirmDoor(uint controllerID, string doorID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.ConfirmLock;
                command.IPAddress = client.Address;

                command.Parameters.Add("DoorID", doorID);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DebugDetailed, 
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - DSRManager.ConfirmDoor()" + 
                    controllerID.ToString() + " - Attempting to confirm door : " + doorID);
            }
        }

        /// <summary>
        /// Carries the door ID under "DoorID" with command type GetUserCount.
        /// </summary>
        public void GetUserCount(uint controllerID, string doorID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.GetUserCount;
                command.IPAddress = client.Address;

                command.Parameters.Add("DoorID", doorID);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Does not use the queue. PulseRelay runs at once on the caller's thread, so Pause does
        /// not hold it back. Any exception is logged and not passed to the caller.
        /// </summary>
        public void MomentaryUnlockDoor(uint controllerID, string doorID, long duration)
        {
            try
            {
                if(_webControllers.ContainsKey(controllerID))
                {
                    DSRController client = (DSRController)_webControllers[controllerID];
                    client.PulseRelay(doorID, duration);
                }

                return;
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, ex);
            }
        }

        /// <summary>
        /// Change The Reader Mode {On/Off}
        /// </summary>
        /// <param name="controllerID">Controller ID</param>
        /// <param name="doorID">Door ID</param>
        /// <param name="readerMode">Reader Mode</param>
        public void ChangeReaderMode(uint controllerID, string doorID, ISReaderMode readerMode)
        {
            // Stores the door ID and the mode as separate parameters. The ushort override further
            // down reaches this method by turning the point number into a string.
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.ChangeReaderMode;
                command.IPAddress = client.Address;

                command.Parameters.Add("DoorID", doorID);
                command.Parameters.Add("ReaderMode", readerMode);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// The areas go under the "deviceGroupArea" key, which AddOrModifySubtractiveSchedule also
        /// uses for a different payload type.
        /// </summary>
        public void AddOrModifyDoorSchedule(uint controllerID, List<ISDeviceGroupArea> areas)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.AddOrModifyDeviceGroupAreaSchedules;
                command.IPAddress = client.Address;

                command.Parameters.Add("deviceGroupArea", areas);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }

                
            }
        }

        /// <summary>
        /// Queues a command with no parameters, so it acts on the controller as a whole.
        /// </summary>
        public void ClearDoorSchedule(uint controllerID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.ClearDeviceGroupAreaSchedules;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Like ClearDoorSchedule, this carries no parameters; only the command type differs.
        /// </summary>
        public void RefreshDoorSchedule(uint controllerID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.RefreshDeviceGroupAreaSchedules;
                command.IPAddress = client.Address;


                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// The schedules go under the "deviceGroupArea" key with command type AddOrModifyBlackout.
        /// AddOrModifyHoliday also ends up here.
        /// </summary>
        public void AddOrModifySubtractiveSchedule(uint controllerID, List<SubtractiveSchedule> holidays)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.AddOrModifyBlackout;
                command.IPAddress = client.Address;

                command.Parameters.Add("deviceGroupArea", holidays);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Queues a parameterless ClearDSR command for the controller at that address.
        /// </summary>
        public void ClearDSR(uint controllerID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.ClearDSR;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// A generic SetDoorCommand. The "SetCommand" value "Panic" names the operation, and the
        /// flag travels under a key of that same name.
        /// </summary>
        public void SetPanicMode(uint controllerID, string doorId, bool isPanicMode)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.SetDoorCommand;
                command.IPAddress = client.Address;
                command.Parameters.Add("SetCommand", "Panic");
                command.Parameters.Add("DoorID", doorId);
                command.Parameters.Add("Panic", isPanicMode);

                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Produces a command identical in content to UpdateLockSettings.
        /// </summary>
        public void SetCustomConfiguration(uint controllerID, string doorId, AssaLockSettings settings)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.UpdateLockSettings;
                command.IPAddress = client.Address;
                command.Parameters.Add("LockSettings", settings);
                command.Parameters.Add("DoorID", doorId);

                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Queues a RegisterCallback command for the controller with no parameters.
        /// </summary>
        public void RegisterCallback(uint controllerID)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = ISCommandType.RegisterCallback;
                command.IPAddress = client.Address;

                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        /// <summary>
        /// Sets the credentials on the controller object straight away, without queuing. It returns
        /// false only when the ID is not registered.
        /// </summary>
        public bool SetCredentials(uint controllerID, string username, string password)
        {
            if (_webControllers.ContainsKey(controllerID))
            {
                DSRController client = (DSRController)_webControllers[controllerID];
                client.Username = username;
                client.Password = password;

                return true;
            }

            return false;
        }

        /// <summary>
        /// Only stops CommandWatcher from taking commands off the queue. Callers can still enqueue,
        /// so commands pile up until Resume. The callback listener and the per-controller
        /// processing tasks keep running.
        /// </summary>
        public override void Pause()
        {
            active = false;
        }

        public override void Resume()
        {
            active = true;
        }

        /// <summary>
        /// The numeric point becomes the door ID string, so point 5 becomes door "5".
        /// </summary>
        public override void ChangeReaderMode(uint controllerID, ushort pointID, ISReaderMode mode)
        {
            ChangeReaderMode(controllerID, pointID.ToString(), mode);
        }

        /// <summary>
        /// Holidays go to the router as the subtractive schedules of their holiday groups (1..8).
        /// </summary>
        public override void AddOrModifyHoliday(uint controllerID, ushort holidayGroup, List<ISHoliday> holidays)
        {
            // holidayGroup is not read. The holidays are converted by
            // DSR8Controller.HolidaysToSchedules whatever the controller's DSR version is.
            AddOrModifySubtractiveSchedule(controllerID, DSR8Controller.HolidaysToSchedules(holidays));
        }

        public override void RebootController(uint controllerID)
        {
            // Sends no parameter, so EnqueueCommand skips the Parameters.Add call.
            EnqueueCommand(controllerID, ISCommandType.RebootController, null, null);
        }

        public override void RemoveHoliday(uint controllerID, ushort pointID, List<ISHoliday> holidays)
        {
            EnqueueCommand(controllerID, ISCommandType.RemoveHoliday, "Holidays", holidays);
        }

        /// <summary>The router numbers no events: the controller reads its logs from its last event time on.</summary>
        public override void GetAuditTrail(uint controllerID, uint lastEventID)
        {
            // lastEventID is not read; the queued command carries no parameters.
            EnqueueCommand(controllerID, ISCommandType.AuditTrail, null, null);
        }

        /// <summary>
        /// pointID is not read; the formats list goes under "CardFormats".
        /// </summary>
        public override void ModifyCardFormat(uint controllerID, ushort pointID, List<ISCardFormat> format)
        {
            EnqueueCommand(controllerID, ISCommandType.UpdateCardFormat, "CardFormats", format);
        }

        /// <summary>Queues a command with one parameter (none where key is null) for a known controller.</summary>
        private void EnqueueCommand(uint controllerID, ISCommandType type, string key, object value)
        {
            // Unlike the hand-written methods, this reads Address through the base WebController
            // type without casting to DSRController.
            if (_webControllers.ContainsKey(controllerID))
            {
                ISCommand command = new ISCommand(controllerID, 0);
                command.CommandType = type;
                command.IPAddress = _webControllers[controllerID].Address;
                if (key != null) command.Parameters.Add(key, value);
                lock (_commandLock)
                {
                    CommandQueue.Enqueue(command);
                }
            }
        }

        #region RUNNING_METHODS
        /// <summary>
        /// Active Controller Thread
        /// </summary>
        protected override void CommandWatcher()
        {
            // Each pass makes sure the listener is running, forwards at most one queued command,
            // and starts processing tasks for controllers that need them, then sleeps 50 ms. A
            // single dequeue per pass caps forwarding at about 20 commands a second across all
            // controllers.
            while (running)
            {
                try
                {
                    // If Start throws, for example because the prefix cannot be bound, IsListening
                    // stays false and the attempt repeats on every later pass. The exception is
                    // logged each time.
                    if (!_callbackListener.IsListening)
                    {
                        _callbackListener.Start();
                        // Arms the first BeginGetContext. After that, each NotificationReceived
                        // re-arms the next one in its finally block, so this runs again only after
                        // the listener has stopped.
                        WaitForCallback();
                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Normal, ex);
                }

                try
                {
                    if (active && CommandQueue.Count > 0)
                    {
                        ISCommand command = null;
                        CommandQueue.TryDequeue(out command);

                        // A command whose controller was removed after it was queued is logged and
                        // dropped instead of being delivered.
                        if (command != null && _webControllers.ContainsKey(command.ControllerID))
                        {
                            ((DSRController)_webControllers[command.ControllerID]).QueueCommand(command);
                        }
                        else
                        {
                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DebugBasic,
                            "Controller " + command.ControllerID.ToString() + " does not exist. Command " + command.CommandType.ToString() + " ignored.");
                        }
                    }

                    foreach (DSRController client in _webControllers.Values)
                    {
                        // Every registered controller is checked on every pass, whether or not a
                        // command was forwarded in this pass.
                        if (client.NeedsProcessQueue())
                        {
                            // The flag is set on this thread before the task is scheduled, so it
                            // is already set by the time the next pass calls NeedsProcessQueue on
                            // the same controller.
                            client.ProcessingQueue = true;
                            // ProcessQueues runs on the default thread pool scheduler with no
                            // cancellation. This thread does not wait for it.
                            Task.Factory.StartNew(new Action(client.ProcessQueues), System.Threading.CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Default);
                        }
                    }

                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Normal, ex);
                }

                Thread.Sleep(50);

            }
        }

        protected override void FinishedProcessingQueue(IAsyncResult ar)
        {
            try
            {
                // AsyncState holds the delegate that was invoked. EndInvoke on it finishes the
                // asynchronous call, and any exception that comes out of it is swallowed.
                ProcessControllerQueue obj = (ProcessControllerQueue)ar.AsyncState;
                obj.EndInvoke(ar);
            }
            catch { }
        }

        /// <summary>
        /// Matches DSRController.ParseRealtimeEvent, which NotificationReceived runs through
        /// BeginInvoke for each routed log entry.
        /// </summary>
        protected delegate void ProcessRealtimeEvent(XElement element, string originID);
        protected void FinishedRealtimeEventProcessing(IAsyncResult ar)
        {
            try
            {
                ProcessRealtimeEvent obj = (ProcessRealtimeEvent)ar.AsyncState;
            }
            catch { }
        }

        /// <summary>
        /// Matches DSRController.ParseRealtimeUpdate, used for each routed accessPoint element.
        /// </summary>
        protected delegate void ProcessUpdateEvent(XElement element);
        protected void FinishedUpdateEventProcessing(IAsyncResult ar)
        {
            try
            {
                ProcessUpdateEvent obj = (ProcessUpdateEvent)ar.AsyncState;
            }
            catch { }
        }
        #endregion RUNNING_METHODS

        #region CALLBACK_METHODS
        /// <summary>
        /// Only one context request is outstanding at a time. If BeginGetContext throws, for
        /// example after Stop, the error is swallowed and no request is armed until CommandWatcher
        /// starts the listener again.
        /// </summary>
        private void WaitForCallback()
        {
            try
            {
                _callbackListener.BeginGetContext(new AsyncCallback(NotificationReceived), _callbackListener);
            }
            catch { }
        }

        /// <summary>
        /// Completes the pending context and reads the whole body. A SOAP 1.2 body is parsed, and
        /// its WS-Addressing Action decides how its entries are routed to controllers. A reply
        /// whose RelatesTo echoes the incoming MessageID is written back.
        /// </summary>
        private void NotificationReceived(IAsyncResult result)
        {
            string request = string.Empty;
            string address = string.Empty;
            IPEndPoint remoteAddress = null;
            try
            {
                HttpListener _listener = (HttpListener)result.AsyncState;
                HttpListenerContext _context = _listener.EndGetContext(result);
                HttpListenerRequest _request = _context.Request;

                address = _request.Url.ToString();

                remoteAddress = _request.RemoteEndPoint;

                using (StreamReader reader = new StreamReader(_request.InputStream))
                {
                    request = reader.ReadToEnd();
                }

                // An empty body gets an empty 200 reply. The return still runs the finally block,
                // so the listener is re-armed.
                if(string.IsNullOrEmpty(request))
                {
                    _context.Response.StatusCode = 200;
                    _context.Response.KeepAlive = false;
                    _context.Response.ContentType = "application/soap+xml; charset=UTF-8\r\n";
                    _context.Response.ContentLength64 = 0;
                    _context.Response.Close();
                    return;
                }
                
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.MethodTime,
                    string.Format("Requester : {0} - Request URI : {1}  - Payload : {2} ", 
                    remoteAddress.ToString(), 
                    address, 
                    request));

                XDocument doc = XDocument.Parse(request);

                // The prefixes only serve the XPath queries below. Elements such as logEntry and
                // accessPoint are looked up by name with no namespace.
                XmlNamespaceManager ns = new XmlNamespaceManager(new NameTable());
                ns.AddNamespace("soap", "http://www.w3.org/2003/05/soap-envelope");
                ns.AddNamespace("ns2", "http://xml.assaabloy.com/dsr/2.0");
                ns.AddNamespace("a", "http://www.w3.org/2005/08/addressing");

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Dump, doc.ToString());

                // The path starts at the document root. A missing header element gives an empty
                // string, so RelatesTo in the reply would then be empty.
                XElement element = doc.XPathSelectElement("soap:Envelope/soap:Header/a:MessageID", ns);
                string messageID = element != null ? element.Value : string.Empty;

                element = doc.XPathSelectElement("soap:Envelope/soap:Header/a:Action", ns);
                string action = element != null ? element.Value : string.Empty;

                string responseString = string.Empty;
                // An Action that matches neither case leaves responseString empty, so the caller
                // gets a 200 with no body.
                switch (action)
                {
                    case "http://xml.assaabloy.com/dsr/2.0/DsrCallbackInterface/newEvent":
                        // Descendants with a bare name matches only logEntry elements that have no
                        // XML namespace. Entries in the ns2 namespace would not be found.
                        foreach(XElement evnt in doc.Descendants("logEntry"))
                        {
                            // The relative path finds originId inside origin. If either is
                            // missing, originId becomes an empty string.
                            element = evnt.XPathSelectElement("origin/originId");                
                            string originId = element == null ? string.Empty : element.Value;
                           

                            // A logEntry without a code element throws here. The whole request
                            // then lands in the catch block, which writes no reply.
                            string code = evnt.Element("code").Value;

                            // The first registered controller that reports the origin lock gets
                            // the event. An entry whose origin no controller holds is dropped
                            // without a log line.
                            foreach (uint controllerId in _webControllers.Keys)
                            {
                                DSRController cont = ((DSRController)_webControllers[controllerId]);
                                if(cont.LockIsPresent(originId))
                                {
                                    ProcessRealtimeEvent processRealtimeEvent = new ProcessRealtimeEvent(cont.ParseRealtimeEvent);
                                    // The parse runs asynchronously through BeginInvoke. The reply
                                    // below is sent without waiting for parsing to finish.
                                    processRealtimeEvent.BeginInvoke(evnt, originId, FinishedRealtimeEventProcessing, processRealtimeEvent);
                                    break;
                                }
                            }
                        }
                        responseString = GenerateEventResponse(messageID);
                        break;
                    case "http://xml.assaabloy.com/dsr/2.0/DsrCallbackInterface/notifyUpdated":
                        foreach(XElement evnt in doc.Descendants("accessPoint"))
                        {                          
                            // An accessPoint without an id attribute throws and aborts the request
                            // the same way a missing code element does.
                            string id = evnt.Attribute("id").Value;
                            bool processed = false;
                            bool ipmatch = false;
                            foreach(uint controllerId in _webControllers.Keys)
                            {
                                DSRController cont = ((DSRController)_webControllers[controllerId]);
                                if(cont.LockIsPresent(id))
                                {
                                    ProcessUpdateEvent processUpdateEvent = new ProcessUpdateEvent(cont.ParseRealtimeUpdate);
                                    processUpdateEvent.BeginInvoke(evnt, FinishedUpdateEventProcessing, processUpdateEvent);
                                    processed = true;
                                    break;
                                }

                                // Checked only for controllers visited before a lock match. This
                                // does not matter, because ipmatch is used only when no controller
                                // claimed the lock.
                                if(cont.IsIPMatch(remoteAddress))
                                {
                                    ipmatch = true;
                                }
                            }

                            // An unknown lock coming from a known router triggers a door-list
                            // refresh on every controller, not just the one whose IP matched. With
                            // 2 controllers and 3 unknown access points in one message, 6
                            // GetDoorList commands are queued.
                            if(!processed && ipmatch)
                            {
                                foreach (uint controllerId in _webControllers.Keys)
                                {
                                    GetDoorList(controllerId);
                                }
                            }
                        }
                        responseString = GenerateNotifyUpdateResponse(messageID);
                        break;
                    default:
                        break;
                }                

                _context.Response.StatusCode = 200;
                _context.Response.KeepAlive = false;
                _context.Response.ContentType = "application/soap+xml; charset=UTF-8\r\n";
                // The length is counted in characters. It matches the bytes the UTF-8 writer sends
                // only while the reply, including the echoed message ID, is pure ASCII.
                _context.Response.ContentLength64 = responseString.Length;
                // Disposing the writer flushes the text into the response stream before Close.
                using (StreamWriter writer = new StreamWriter(_context.Response.OutputStream))
                {
                    writer.Write(responseString);
                }

                // Close the HTTP connection.
                _context.Response.Close();
                
                return;
            }
            catch (Exception ex)
            {
                // remoteAddress, address and request hold whatever was captured before the
                // failure. Any of them may still be null or empty here.
                Logger.Instance.LogException(ISLoggingLevel.Normal, ex);

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Normal,
                    string.Format("Requester : {0} - Request URI : {1}  - Payload : {2} ", remoteAddress, address, request));
            }
            finally
            {
                // Runs after success, the empty-body return and failure alike, so one bad request
                // does not stop the listener from accepting the next.
                WaitForCallback();
            }
        }

        private void CallbackReceived(object sender)
        {
            try
            {
                ISSocket socket = (ISSocket)sender;
                byte[] bytes = socket.ReceivedDataBuffer.ToArray();
            }
            catch(Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, ex);
            }
        }

        /// <summary>
        /// Builds a SOAP 1.2 envelope by hand. It gets a fresh random MessageID, its To header is
        /// the WS-Addressing anonymous address, and RelatesTo carries the caller's message ID
        /// inserted as-is.
        /// </summary>
        private string GenerateEventResponse(string messageID)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<soap:Envelope xmlns:soap=\"http://www.w3.org/2003/05/soap-envelope\">");
            sb.Append("<soap:Header>");
            sb.Append("<Action xmlns=\"http://www.w3.org/2005/08/addressing\">http://xml.assaabloy.com/dsr/2.0/ManagementInterface/newEventResponse</Action>");
            sb.Append("<MessageID xmlns=\"http://www.w3.org/2005/08/addressing\">urn:uuid:" + Guid.NewGuid().ToString() + "</MessageID>");
            sb.Append("<To xmlns=\"http://www.w3.org/2005/08/addressing\">http://www.w3.org/2005/08/addressing/anonymous</To>");
            sb.Append("<RelatesTo xmlns=\"http://www.w3.org/2005/08/addressing\">" + messageID + "</RelatesTo>");
            sb.Append("</soap:Header>");
            sb.Append("<soap:Body>");
            sb.Append("<ns2:newEventResponse xmlns:ns2=\"http://xml.assaabloy.com/dsr/2.0\"/>");
            sb.Append("</soap:Body>");
            sb.Append("</soap:Envelope>");

            return sb.ToString();
        }

        /// <summary>
        /// Same envelope as GenerateEventResponse; only the Action URI and the body element name
        /// differ.
        /// </summary>
        private string GenerateNotifyUpdateResponse(string messageID)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<soap:Envelope xmlns:soap=\"http://www.w3.org/2003/05/soap-envelope\">");
            sb.Append("<soap:Header>");
            sb.Append("<Action xmlns=\"http://www.w3.org/2005/08/addressing\">http://xml.assaabloy.com/dsr/2.0/ManagementInterface/notifyUpdatedResponse</Action>");
            sb.Append("<MessageID xmlns=\"http://www.w3.org/2005/08/addressing\">urn:uuid:" + Guid.NewGuid().ToString() + "</MessageID>");
            sb.Append("<To xmlns=\"http://www.w3.org/2005/08/addressing\">http://www.w3.org/2005/08/addressing/anonymous</To>");
            sb.Append("<RelatesTo xmlns=\"http://www.w3.org/2005/08/addressing\">" + messageID + "</RelatesTo>");
            sb.Append("</soap:Header>");
            sb.Append("<soap:Body>");
            sb.Append("<ns2:notifyUpdatedResponse xmlns:ns2=\"http://xml.assaabloy.com/dsr/2.0\"/>");
            sb.Append("</soap:Body>");
            sb.Append("</soap:Envelope>");

            return sb.ToString();
        }

        /// <summary>
        /// Removes the entry only while the stored socket is itself disconnected. If a newer socket
        /// from the same address has replaced the old one, the old socket's disconnect leaves the
        /// newer entry in place.
        /// </summary>
        private void SocketDisconnected(object sender)
        {
            ISSocket socket = (ISSocket)sender;

            lock (_connectedCallbackLock)
            {
                if(_callbackConnections.ContainsKey(socket.RemoteAddress) && !_callbackConnections[socket.RemoteAddress].Connected)
                {
                    _callbackConnections.Remove(socket.RemoteAddress);
                }
                
            }
        }

        /// <summary>
        /// Subscribes to the socket's disconnect before storing it. A new connection from an
        /// address already in the map replaces the stored socket, so the latest connection wins.
        /// The read starts while the lock is still held.
        /// </summary>
        private void NewCallbackConnection(object sender, ISNewSocketEventArgs args)
        {
            ISSocket socket = args.socket;
            socket.DisconnectedEvent += SocketDisconnected;

            lock(_connectedCallbackLock)
            {
                if(!_callbackConnections.ContainsKey(socket.RemoteAddress))
                {
                    _callbackConnections.Add(socket.RemoteAddress, socket);
                }
                else
                {
                    _callbackConnections.Remove(socket.RemoteAddress);
                    _callbackConnections.Add(socket.RemoteAddress, socket);
                }

                socket.BeginRead();
            }
        }

        /// <summary>
        /// A missing file is skipped without logging, which leaves the list empty. Each CardFormat
        /// element adds one AssaDecodeFormat. A missing or empty child becomes 0 or false.
        /// </summary>
        private void LoadCardFormats(string fileName)
        {
            if(File.Exists(fileName))
            {
                try
                {
                    XDocument doc = XDocument.Load(fileName);

                    foreach(XElement element in doc.Descendants("CardFormat"))
                    {
                        AssaDecodeFormat aFormat = new AssaDecodeFormat();
                        aFormat.Name = element.Element("Name") != null ? element.Element("Name").Value : string.Empty;
                        // "26" gives 26, and an empty or missing element gives 0. Text such as
                        // "abc", or a value above 65535 such as "70000", throws and ends the loop.
                        aFormat.NumBits = element.Element("NumBits") != null && !string.IsNullOrEmpty(element.Element("NumBits").Value) ?
                            ushort.Parse(element.Element("NumBits").Value) : (ushort)0;
                        aFormat.FacilityCodeBits = element.Element("FacilityCodeBits") != null && !string.IsNullOrEmpty(element.Element("FacilityCodeBits").Value) ?
                            ushort.Parse(element.Element("FacilityCodeBits").Value) : (ushort)0;
                        aFormat.FacilityCodeOffset = element.Element("FacilityCodeOffset") != null && !string.IsNullOrEmpty(element.Element("FacilityCodeOffset").Value) ?
                           ushort.Parse(element.Element("FacilityCodeOffset").Value) : (ushort)0;
                        aFormat.CardNumberBits = element.Element("CardNumberBits") != null && !string.IsNullOrEmpty(element.Element("CardNumberBits").Value) ?
                           ushort.Parse(element.Element("CardNumberBits").Value) : (ushort)0;
                        aFormat.CardNumberOffset = element.Element("CardNumberOffset") != null && !string.IsNullOrEmpty(element.Element("CardNumberOffset").Value) ?
                           ushort.Parse(element.Element("CardNumberOffset").Value) : (ushort)0;
                        aFormat.EvenParityBits = element.Element("EvenParityBits") != null && !string.IsNullOrEmpty(element.Element("EvenParityBits").Value) ?
                           ushort.Parse(element.Element("EvenParityBits").Value) : (ushort)0;
                        aFormat.EvenParityOffset = element.Element("EvenParityOffset") != null && !string.IsNullOrEmpty(element.Element("EvenParityOffset").Value) ?
                           ushort.Parse(element.Element("EvenParityOffset").Value) : (ushort)0;
                        aFormat.OddParityBits = element.Element("OddParityBits") != null && !string.IsNullOrEmpty(element.Element("OddParityBits").Value) ?
                           ushort.Parse(element.Element("OddParityBits").Value) : (ushort)0;
                        aFormat.OddParityOffset = element.Element("OddParityOffset") != null && !string.IsNullOrEmpty(element.Element("OddParityOffset").Value) ?
                           ushort.Parse(element.Element("OddParityOffset").Value) : (ushort)0;
                        // The XML name HasSentinelBit sets HasSentinel. bool.Parse accepts "true"
                        // or "false" in any letter case, and anything else, such as "1", throws.
                        aFormat.HasSentinel = element.Element("HasSentinelBit") != null && !string.IsNullOrEmpty(element.Element("HasSentinelBit").Value) ?
                            bool.Parse(element.Element("HasSentinelBit").Value) : false;
                        aFormat.IsPrimary = element.Element("IsPrimary") != null && !string.IsNullOrEmpty(element.Element("IsPrimary").Value) ?
                            bool.Parse(element.Element("IsPrimary").Value) : false;
 
                        // Formats are added one at a time. If a later element fails to parse, the
                        // formats already added stay in the list and the rest of the file is
                        // skipped.
                        DriverCardFormats.Add(aFormat);
                    }
                }
                catch (Exception ex)
                {
                    // The file name is logged before the exception, so the log shows which file
                    // failed.
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Normal, "Could not parse the XML in : " + fileName);
                    Logger.Instance.LogException(ISLoggingLevel.Normal, ex);
                }
            }
        }
        #endregion CALLBACK_METHODS
        #endregion METHODS
    }
}
