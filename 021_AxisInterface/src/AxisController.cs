/*
 * Keeps the connection state and command-queue processing for one Axis controller. It holds a set
 * of service clients, in current and legacy versions, that talk to the device with HTTP digest
 * authentication. Setting Username or Password copies the new value into every client and into the
 * event parser, then stops realtime polling and flags it to reconnect. ProcessQueues first runs a
 * heartbeat check: it marks a system-time request as due, calls GetSystemDateTime, and takes the
 * controller offline once too many heartbeats are missed. After that it dequeues at most one
 * command and hands it to ProcessSingleCommand. ProcessPriorityQueue does the same dequeue-and-run
 * step for the priority queue, without the heartbeat check.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Security;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using AxisInterface.AxisDoorControlService;
using AxisInterface.AxisDoorControlServiceLegacy;
using AxisInterface.AxisIdPointService;
using AxisInterface.AxisIdPointServiceLegacy;
using  AxisInterface.AxisIOService;
using AxisInterface.AxisRemoteIO;
using AxisInterface.ConnectionService;
using AxisInterface.DoorControlService;
using AxisInterface.DoorControlServiceLegacy;
using AxisInterface.EventLoggerService;
using AxisInterface.IDPointService;
using AxisInterface.IdPointServiceLegacy;
using AxisInterface.PACSService;
using AxisInterface.PACSAxisService;
using AxisInterface.PACSAxisServiceLegacy;
using AxisInterface.PACSServiceLegacy;
using AxisInterface.ScheduleService;
using AxisInterface.ScheduleServiceLegacy;
using AxisInterface.TriggerAndMacroActionService;
using AxisInterface.TriggerAndMacroEventService;
using AxisInterface.UserService;
using System.Diagnostics;
using System.Security.Cryptography.X509Certificates;
using AxisMediaParserLib;
using System.ServiceModel.Description;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {
        #region Public Properties

        internal long _totalMissedHeartbeats = 0;
        internal long _totalSuccessHeartbeats = 0;
        /// <summary>
        /// Cached device configuration, with one array per service generation: the
        /// AxisDoorControlService/PACSAxisService types for current firmware and the Legacy types
        /// for older firmware.
        /// </summary>
        private AxisDoorControlService.DoorConfiguration[] _doorConfigList;
        private AxisDoorControlServiceLegacy.DoorConfiguration[] _doorConfigListLegacy;
        private PACSAxisService.AccessPoint[] _accessPoints;
        private PACSServiceLegacy.AccessPoint[] _accessPointsLegacy;
        private AxisDoorControlService.Door[] _doors;
        private DoorControlServiceLegacy.Door[] _doorsLegacy;
        private AxisIOService.IoAssignment[] _ioAssign;

        private string SerialNumber { get; set; }
        /// <summary>
        /// Reads the count while holding _processQueueLockObject, so the result is only a snapshot
        /// and can change as soon as the lock is released.
        /// </summary>
        internal int CommandQueueCount
        {
            get
            {
                lock (_processQueueLockObject)
                {
                    return _commandQueue.Count;
                }
            }
        }
        /// <summary>
        /// Backed by _streamPort, which starts at 554 from its field initializer until a
        /// constructor or caller sets it.
        /// </summary>
        internal int StreamPort { get => _streamPort; set => _streamPort = value; }
        /// <summary>
        /// Every client field must already be constructed before this setter runs, because the
        /// assignments sit outside the try block and a null client throws straight to the caller.
        /// </summary>
        public override string Username
        {
            // The getter is protected, so other code in the assembly can set the credentials but
            // not read them back through this property.
            protected get { return _username; }
            set
            {
                _username = value;

                _eventService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;                
                _scheduleService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _doorControlService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _pacsService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _pacsServiceAccessLevel.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _userService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisIDpointService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _pacsAxisService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisDoorService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisIOService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _idpointService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisConnectionService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _triggerAndMacroActionService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _triggerAndMacroEventService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _remoteIOService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;               

                _idpointServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _scheduleServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _doorControlServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _pacsServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisIDpointServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _pacsAxisServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisDoorServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _pacsServiceAccessLevelLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _userServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;

                // The media event parser gets the same username, so the realtime event stream
                // authenticates with the same account as the service calls.
                _eventParser.MediaUsername = _username;
                //Need to recreate the session if credentials are changed
                try
                {
                    // If StopRealtimePolling throws, the next line never runs, so
                    // _reconnectRealtime stays unchanged; the exception is only logged at
                    // suppressed level.
                    this.StopRealtimePolling();
                    _reconnectRealtime = true;
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.ISSuppressed, "Controller " + Address, "Username", ex);
                }
            }
        }
        /// <summary>
        /// Works like Username, and also rebuilds _securePassword from the new plain-text value.
        /// </summary>
        public override string Password 
        { 
            protected get { return _password; } 
            set
            {
                _password = value;

                _eventService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _scheduleService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _doorControlService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _pacsService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _pacsServiceAccessLevel.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _userService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisIDpointService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _pacsAxisService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisDoorService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisIOService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _idpointService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisConnectionService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _triggerAndMacroActionService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _triggerAndMacroEventService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _remoteIOService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;

                _idpointServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _scheduleServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _doorControlServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _pacsServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisIDpointServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _pacsAxisServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisDoorServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _pacsServiceAccessLevelLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _userServiceLegacy.ClientCredentials.HttpDigest.ClientCredential.Password = _password;

                _eventParser.MediaPassword = _password;

                //Secure String
                _securePassword.Clear();
                // _securePassword is cleared and refilled one character at a time. A null password
                // throws here, after the clients have already received it. A SecureString that has
                // been made read-only would also throw on Clear or AppendChar.
                foreach (var c in _password)
                {
                    _securePassword.AppendChar(c);
                }
                //Need to recreate the session if credentials are changed
                try
                {
                    // Same reconnect handshake as in Username: the realtime session is rebuilt
                    // with the new credentials on a later pass.
                    this.StopRealtimePolling();
                    _reconnectRealtime = true;
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.ISSuppressed, "Controller " + Address, "Password", ex);
                }
            }
        }
        /// <summary>
        /// Only stores the flag; nothing in this setter reconfigures the service clients'
        /// transport.
        /// </summary>
        internal bool SSL
        {
            get { return _ssl; }
            set
            {
                _ssl = value;
            }
        }
        internal bool UseServerTime { get; set; }
        internal int MajorFirmware { get; set; }
        internal int MinorFirmware { get; set; }
        internal int MicroFirmware { get; set; }
        internal bool UseFacilityCode { get; set; }
        private bool DSTEnabled { get; set; }
        internal event ISEventHandler EventAvailable;
        internal bool RealtimeDisconnectTriggersControllerOffline { get; set; }
        /// <summary>
        /// Keyed by a ushort input number; the bool holds that input's state.
        /// </summary>
        internal Dictionary<ushort, bool> VirtualInputs { get; set; }

        #endregion //Public Properties

        #region Constructors

        //keeps the interface complete.
        internal AxisController(uint controllerID, string address, int port, int streamPort) : this(controllerID, address, port, streamPort, false, "") {}
        /// <summary>
        /// Both short constructors chain to the six-argument constructor with an empty final
        /// string; the first one also passes SSL as false.
        /// </summary>
        internal AxisController(uint controllerID, string address, int port, int streamPort, bool SSLFlag) : this(controllerID, address, port, streamPort, SSLFlag, "") { }
        #endregion //Constructors

        /// <summary>
        /// Called repeatedly. Each call does one heartbeat step and runs at most one
        /// normal-priority command. The finally block always clears ProcessingQueue, including on
        /// the early return when there is nothing to do.
        /// </summary>
        internal void ProcessQueues()
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISVerbose,
                string.Format("{0} - {1} -  ProcessQueue Called.  Commands Queued:{4} ProcessingQueue:{5} Connected:{7} ReadyForCommands:{6} _lastSystemTimeRequest:{2} DateRequested:{3}  ",
                DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _lastSystemTimeRequest.ToString("MMM dd, yyyy HH:mm:ss:fff"), _dateRequested, _commandQueue.Count, ProcessingQueue,
                    _readyForCommands, _connected));

            try
            {
                lock (_systemTimeObject)
                {
                    // _lastSystemTimeRequest starts at DateTime.MinValue, so the very first pass
                    // always sets the flag. With a 30-second interval and a last request at
                    // 12:00:00, a pass at 12:00:31 sets _dateRequested, while a pass at 12:00:20
                    // leaves it alone. The !_dateRequested test stops a pending request from being
                    // flagged twice.
                    if (_lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < DateTime.Now && !_dateRequested)
                    {
                        _dateRequested = true;
                    }
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDebugLongVerbose, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address +
                    " - ProcessQueue DateRequested : " + _dateRequested.ToString() + " _lastSystemTimeRequest : " + _lastSystemTimeRequest.ToString());
                // Called on every pass, whether or not the flag was set just above.
                GetSystemDateTime();
                // The comparison is strictly greater than, so a count equal to
                // MAX_MISSED_HEARTBEATS keeps the controller online. While the count stays above
                // the limit, ControllerOffline is called on every pass, but the log line appears
                // only while _connected is still true.
                if (_missedHeartbeat > MAX_MISSED_HEARTBEATS)
                {
                    if (_connected) 
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISMinor, 
                            string.Format("{0} - {1} - Controller {2} offline due to excessive missed heartbeats. Missed Heartbeats : {3}",
                            DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ControllerID, _missedHeartbeat));
                    }
                    ControllerOffline();
                }
            }
            catch (Exception ex)
            {
                // A failure in the heartbeat step is logged and swallowed, so command processing
                // below still gets its chance on this pass.
                Logger.Instance.LogException(ISLoggingLevel.ISSuppressed, ex);
            }
            // The GUID ties the dequeue, start and elapsed-time log lines of one command together,
            // because several controllers may write to the same log.
            Stopwatch AxisExcutionTimer = new Stopwatch();
            Guid CommandGUID = Guid.NewGuid();
            AxisExcutionTimer.Start();
            string commandType = string.Empty;

            try
            {
                ISCommand CurrentCommand = null;

                // The emptiness check and the dequeue share one _commandListLock section, so the
                // queue cannot be emptied by another thread between them. Returning from inside
                // the try still runs the finally block.
                lock (_commandListLock)
                {
                    if (_commandQueue.Count == 0 || !_connected)
                    {
                        return;
                    }

                    // Only one command is taken per call, so a long queue drains over many calls.
                    CurrentCommand = DequeueCommand();
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISVerbose,
                    string.Format("{0} - {1} - Command Dequeued - CommandQueue Count : {2} - GUID : {3}",
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _commandQueue.Count, CommandGUID));
                // commandType stays empty unless a command was dequeued, and the finally block
                // relies on that to skip the elapsed-time log on idle passes.
                commandType = CurrentCommand.CommandType.ToString();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDebug,
                    string.Format("{0} - {1} - {2} - GUID : {3}",
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, commandType, CommandGUID));

                // An exception from the command is caught below and only logged; the command is
                // not put back on the queue here.
                ProcessSingleCommand(CurrentCommand);   
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ISSuppressed, "Controller " + Address, "ProcessQueues()", ex);
            }
            finally
            {
                // Cleared on every exit path, so a caller that sets ProcessingQueue before calling
                // can schedule the next pass.
                ProcessingQueue = false;
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDebugLongVerbose, string.Format("{0} - {1} -  A1001 ProcessingQueue Changed : {2}  ",
                DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ProcessingQueue));
                AxisExcutionTimer.Stop();
                if (commandType != string.Empty)
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDebug, 
                        string.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", 
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, commandType, AxisExcutionTimer.ElapsedMilliseconds, CommandGUID));
                }
            }
        }

        /// <summary>
        /// Mirrors ProcessQueues for _priorityCommandQueue, but runs no heartbeat or system-time
        /// step.
        /// </summary>
        internal void ProcessPriorityQueue()
        {
            Stopwatch AxisExcutionTimer = new Stopwatch();
            Guid CommandGUID = Guid.NewGuid();
            AxisExcutionTimer.Start();
            string commandType = string.Empty;
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISVerbose,
                string.Format("{0} - {1} -  ProcessPriorityQueue() Called.  Commands Queued:{2} ProcessingPriorityQueue:{3} Connected:{4} ReadyForCommands:{5}",
                DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _priorityCommandQueue.Count, ProcessingPriorityQueue, 
                    _connected,
                    _readyForCommands));
            try
            {
                ISCommand CurrentCommand = null;

                // Unlike ProcessQueues, the count check and the dequeue here are not wrapped in a
                // lock.
                if (_priorityCommandQueue.Count == 0 || !_connected)
                {
                    return;
                }

                CurrentCommand = DequeuePriorityCommand();

                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISVerbose,
                    string.Format("{0} - {1} - Priority Command Dequeued - PriorityCommandQueue Count : {2} - GUID : {3}",
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _priorityCommandQueue.Count, CommandGUID));
                commandType = CurrentCommand.CommandType.ToString();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDebug,
                    string.Format("{0} - {1} - {2} - GUID : {3}",
                    DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, commandType, CommandGUID));

                ProcessSingleCommand(CurrentCommand);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ISSuppressed, "Controller " + Address, "ProcessPriorityQueue()", ex);
            }
            finally
            {
                // Cleared on every exit path, including the early return, just as ProcessingQueue
                // is in ProcessQueues.
                ProcessingPriorityQueue = false;
                AxisExcutionTimer.Stop();
                if (commandType != string.Empty)
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.ISDebug,
                        string.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", 
                        DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, commandType, AxisExcutionTimer.ElapsedMilliseconds, CommandGUID));
                }
            }
        }

        #region Lightweight Realtime Monitoring

        #region Engine
        /// <summary>
        /// Composite-format template: {0} receives a topic expression, and the tns1 (ONVIF) and
        /// tnsaxis (Axis) prefixes declared here are the ones that expression can use. The template
        /// has no other braces, so string.Format can fill it as written.
        /// </summary>
        private const string TOPIC_XML = "<wsnt:TopicExpression xmlns:tns1=\"http://www.onvif.org/ver10/topics\" xmlns:tnsaxis=\"http://www.axis.com/2009/event/topics\" xmlns:wsnt=\"http://docs.oasis-open.org/wsn/b-2\" Dialect=\"http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet\">{0}</wsnt:TopicExpression>";
        /// <summary>
        /// Composite-format template whose {0} receives an item-filter expression on message
        /// content, under the ONVIF ItemFilter dialect.
        /// </summary>
        private const string MESSAGE_XML = "<wsnt:MessageContent xmlns:wsnt=\"http://docs.oasis-open.org/wsn/b-2\" Dialect=\"http://www.onvif.org/ver10/tev/messageContentFilter/ItemFilter\">{0}</wsnt:MessageContent>";
        /// <summary>
        /// Static, so one instance is shared by every AxisController in the process.
        /// </summary>
        private static ISINIFile _iniFile = null;
        /// <summary>
        /// A plain Queue&lt;ISMessage&gt; that is not thread-safe, so callers on different threads
        /// must coordinate their access.
        /// </summary>
        internal Queue<ISMessage> _responseQueue = new Queue<ISMessage>();

        /// <summary>
        /// Each client below also appears in both the Username and Password setters. A new client
        /// must be added to both, or it will keep stale credentials. _remoteIOService,
        /// _axisIOService, _axisConnectionService and the two trigger-and-macro clients have no
        /// legacy counterpart.
        /// </summary>
        private EventLoggerPortClient _eventService;
        private ScheduleAxisPortClient _scheduleService;
        private ScheduleServiceLegacy.SchedulePortClient _scheduleServiceLegacy;
        private DoorControlService.DoorControlPortClient _doorControlService;
        private DoorControlServiceLegacy.DoorControlPortClient _doorControlServiceLegacy;
        private PACSService.PACSPortClient _pacsService;
        private PACSServiceLegacy.PACSPortClient _pacsServiceLegacy;
        /// <summary>
        /// A second client of the same PACS type as _pacsService; it gets its own credentials in
        /// the setters.
        /// </summary>
        private PACSService.PACSPortClient _pacsServiceAccessLevel;
        private PACSServiceLegacy.PACSPortClient _pacsServiceAccessLevelLegacy;
        private UserAxisPortClient _userService;
        private UserServiceLegacy.UserPortClient _userServiceLegacy;
        private PACSAxisService.PACSAxisPortClient _pacsAxisService;
        private PACSAxisServiceLegacy.PACSAxisPortClient _pacsAxisServiceLegacy;
        private AxisIdPointService.AxisIdPointPortClient _axisIDpointService;
        private AxisIdPointServiceLegacy.AxisIdPointPortClient _axisIDpointServiceLegacy;
        private IDPointService.IdPointPortClient _idpointService;
        private IdPointServiceLegacy.IdPointPortClient _idpointServiceLegacy;
        private AxisDoorControlService.AxisDoorControlPortClient _axisDoorService;
        private AxisDoorControlServiceLegacy.AxisDoorControlPortClient _axisDoorServiceLegacy;
        private AxisIoPortClient _axisIOService;
        private ActionClient _triggerAndMacroActionService;
        private EventClient _triggerAndMacroEventService;
        private RemoteIOPortClient _remoteIOService;
        private ConnectionPortClient _axisConnectionService;

        private uint _controllerID;
        internal string _username;
        /// <summary>
        /// The plain-text copy is kept next to _securePassword because the digest credentials and
        /// the media parser take plain strings.
        /// </summary>
        internal string _password;
        private string _realtimeEventConnstring;
        private string _posixString;
        internal SecureString _securePassword;
        private DateTime _lastEventDate = DateTime.MinValue;
        /// <summary>
        /// The DateTime.MinValue start forces the first heartbeat check in ProcessQueues to mark a
        /// system-time request as due.
        /// </summary>
        private DateTime _lastSystemTimeRequest = DateTime.MinValue;
        private bool _dateRequested = false;
        /// <summary>
        /// Both queue processors return without dequeuing while this is false, so commands stay
        /// queued until the controller is connected again.
        /// </summary>
        private bool _connected = false;
        private bool _attemptingRealtimeConnect = false;
        private bool _ssl = false;
        /// <summary>
        /// Set by the credential setters after realtime polling has stopped, meaning the realtime
        /// session must be rebuilt.
        /// </summary>
        private bool _reconnectRealtime = false;
        private bool _readyForCommands = false;
        /// <summary>
        /// Compared against MAX_MISSED_HEARTBEATS in ProcessQueues; any value above that limit
        /// triggers ControllerOffline.
        /// </summary>
        private int _missedHeartbeat = 0;
        private int _streamPort = 554;

        private AxisMediaParserLib.AxisMediaParser _eventParser;
        /// <summary>
        /// Guards the _lastSystemTimeRequest and _dateRequested check in ProcessQueues.
        /// </summary>
        private readonly object _systemTimeObject = new object();
        private readonly object _realtimeEventParserObject = new object();
        private readonly object _credentialLockObject = new object();

        private int _cookieID = 0;
        private int _numStreams = 0;
        private object buffer;

        #endregion //Engine
        #endregion //Lightweight Realtime Monitoring
    }
}
