/*
 * Drives one access-control panel through seven SOAP clients that share the vapix/services
 * endpoint, plus JSON and plain HTTP requests for time, device parameters and the event log. Host
 * commands wait in a queue; ProcessQueues drains it and ProcessSingleCommand sends each one to a
 * download method. GetSystemDateTime is the heartbeat. It brings the controller online, refreshes
 * the cached door, access-point and IO arrays, and starts a one-shot timer. That timer runs
 * FetchEvents, which turns panel log entries into UEventArgs and rearms itself while Connected.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.ServiceModel;
using System.ServiceModel.Channels;
using UCommon;
using UCommon.Base;
using UCommon.Enum;
using UCommon.AccessControl;
using DalleMex.PACSAxisService;
using DalleMex.AxisDoorControlService;
using DalleMex.AxisScheduleService;
using DalleMex.AxisIOService;
using AccessPoint = DalleMex.PACSAxisService.AccessPoint;

namespace DalleMex.Axis
{
    /// <summary>
    /// Abstract base for one panel connection: subclasses supply DownloadHardware and may set
    /// PanelType, while this class owns the clients, the cached panel configuration, the heartbeat
    /// and the event poll. The cached arrays are shared by command processing and by the timer
    /// thread that runs FetchEvents.
    /// </summary>
    public abstract class AxisController : UBaseWebAccessController
    {
        #region Constants

        /// <summary>
        /// When true, credentials are sent without a FacilityCode entry, and the card profiles
        /// chosen for readers switch to the *_NO_FACILITY variants of AxisConstants.
        /// </summary>
        public bool UseUniversal { get; set; }

        /// <summary>
        /// Milliseconds before the next FetchEvents run. The timer is one-shot and is rearmed only
        /// at the end of each run, so the gap is counted from the end of one fetch and two fetches
        /// never overlap.
        /// </summary>
        internal static readonly int EVENT_POLL_INTERVAL = 3000;
        /// <summary>
        /// The controller goes offline only when the count is greater than this value: with 3, the
        /// fourth empty time response in a row while Connected triggers the offline messages and
        /// stops the event timer.
        /// </summary>
        internal static readonly int MAX_MISSED_HEARTBEATS = 3;
        /// <summary>
        /// Limit sent with each FetchEvents request; anything beyond it is read by looping while
        /// the panel reports More, passing the last rowid back as RowID.
        /// </summary>
        internal static readonly int MAX_EVENTS = 200;
        internal static readonly int PIN_TIMEOUT = 10;
        /// <summary>
        /// Path shared by every SOAP client; the constructor joins it to the scheme, Address and
        /// Port to build the single endpoint address.
        /// </summary>
        protected static readonly string VAPIX_SERVICE = "vapix/services";
        protected static readonly string VAPIX_AXIS_PACS_JSON_SERVICE = "vapix/pacs";

        internal readonly int MAX_RETRIES = 3;

        #endregion Constants

        #region Properties

        /// <summary>
        /// Null when the reported firmware string does not parse as a Version; GetControllerInfo
        /// then leaves FirmwareVersion out of its event.
        /// </summary>
        protected Version Firmware { get; set; }

        /// <summary>
        /// Counts empty heartbeat responses and failed heartbeats; any successful time response
        /// sets it back to 0.
        /// </summary>
        protected int MissedHeartbeats { get; set; }

        /// <summary>
        /// Null until the first successful GetSystemDateTime. FetchEvents converts every event time
        /// with it, which is why the heartbeat sets it before marking the controller Connected and
        /// starting the timer.
        /// </summary>
        protected TimeZoneInfo PanelTimeZone { get; set; }

        /// <summary>
        /// Lower bound of the next event fetch, which asks from one second after this value. It
        /// starts at a fixed early UTC instant, so the first fetch covers the stored log from then
        /// on, and it only moves forward to the newest event time seen.
        /// </summary>
        internal DateTime LastRetrievedEvent { get; set; } = DateTime.ParseExact("2000-01-01T00:00:00Z", "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);

        protected string MacAddress { get; set; } = string.Empty;

        /// <summary>
        /// Selects https or http for every URL the methods build at call time.
        /// </summary>
        internal bool UseSsl { get; set; } = true;

        /// <summary>
        /// While empty, each heartbeat calls GetControllerInfo again, so the device details are
        /// retried until a serial number arrives.
        /// </summary>
        protected string SerialNumber { get; set; } = string.Empty;

        /// <summary>
        /// Last non-empty IANA zone name reported by the panel; GetSystemDateTime maps it to a
        /// Windows zone for PanelTimeZone.
        /// </summary>
        protected string TimeZoneString { get; set; } = string.Empty;

        /// <summary>
        /// Set while GetSystemDateTime runs. A caller that finds it set within 1 ms returns at
        /// once, so heartbeats do not run on top of each other; the method resets it in finally.
        /// </summary>
        internal ManualResetEvent GetTimeRequested { get; } = new ManualResetEvent(false);

        /// <summary>
        /// Chooses how IO and relay names become device numbers. AXIS_A1SL1 parses numbers from the
        /// names, AXIS_A1SK1 uses fixed numbers, and any other value leaves them at 0.
        /// </summary>
        protected UnityPanelType PanelType { get; set; } = UnityPanelType.AXIS_A1SK1;

        #endregion Properties

        #region SOAP Services      

        /// <summary>
        /// Keyed by IdPoint token, holds the KeyValues array of the latest credential read on a
        /// reader. Later access events look up their access point's IdPoint here to report the card
        /// number in Data2.
        /// </summary>
        protected Dictionary<string, JArray> LastCredentialPresent = new Dictionary<string, JArray>();

        /// <summary>
        /// All seven clients get the same binding settings and endpoint; Username and AdminPassword
        /// write their digest credentials together so they stay in step.
        /// </summary>
        protected PACSAxisPortClient _pacsAxisService;
        protected AxisDoorControlPortClient _axisDoorService;
        protected AxisIoPortClient _axisIOService;
        protected DalleMex.AxisIdPointService.AxisIdPointPortClient _axisIDpointService;
        protected ScheduleAxisPortClient _scheduleService;
        private DalleMex.EventLoggerService.EventLoggerPortClient _eventService;

        protected DalleMex.OnvifDoorControlService.DoorControlPortClient _onvifDoorControlService;

        /// <summary>
        /// Caches filled by GetPanelConfiguration and null before its first run. ChangeReaderMode,
        /// AccessLevels and FetchEvents search them, so before the first refresh those methods
        /// throw and only log the error.
        /// </summary>
        protected Door[] _doors;
        protected DoorConfiguration[] _doorConfigList;
        protected AccessPoint[] _accessPoints;
        protected IoAssignment[] _ioAssign;
        protected IoUserInfo[] _ioUserAssign;

        #endregion SOAP Services

        /// <summary>
        /// Created stopped; GetSystemDateTime starts it when the controller comes online,
        /// FetchEvents rearms it, and going offline stops it.
        /// </summary>
        protected Timer RetrieveEventTimer;

        #region Constructor

        /// <summary>
        /// Builds one encoding and transport stack and a separate CustomBinding per service, all
        /// aimed at the same endpoint. No request is sent here.
        /// </summary>
        internal AxisController(uint controllerID, string address, int port)
        {
            ControllerID = controllerID;
            Address = address;
            Port = (port == 0) ? 443 : port;
            // Both transports are created but only one is added; the collection holds references,
            // so the settings below still reach the added elements.
            BindingElementCollection bindings = new BindingElementCollection();
            HttpTransportBindingElement httpTransportBindingElement = new HttpTransportBindingElement();
            HttpsTransportBindingElement httpsTransportBindingElement = new HttpsTransportBindingElement();
            TextMessageEncodingBindingElement textMessageEncodingBindingElement = new TextMessageEncodingBindingElement();
        
            // Encoding goes in before transport because a CustomBinding requires its transport
            // element to be last in the stack.
            bindings.Add(textMessageEncodingBindingElement);

            if (UseSsl)
                bindings.Add(httpsTransportBindingElement);
            else
                bindings.Add(httpTransportBindingElement);

            // These settings are made after the elements were added but before the first
            // CustomBinding is built from the collection, so every binding gets them.
            textMessageEncodingBindingElement.MaxReadPoolSize = 64;
            textMessageEncodingBindingElement.MaxWritePoolSize = 16;
            // The services are called with SOAP 1.2 envelopes in UTF-8.
            textMessageEncodingBindingElement.MessageVersion = MessageVersion.Soap12;
            textMessageEncodingBindingElement.WriteEncoding = System.Text.Encoding.UTF8;

            httpTransportBindingElement.ManualAddressing = false;
            // 2147483647 is int.MaxValue, which lifts the buffer and message size limits so large
            // replies, such as full schedule or credential lists, are not rejected by size.
            httpTransportBindingElement.MaxBufferPoolSize = 2147483647L;
            httpTransportBindingElement.MaxReceivedMessageSize = 2147483647L;
            httpTransportBindingElement.AllowCookies = false;
            httpTransportBindingElement.BypassProxyOnLocal = false;
            httpTransportBindingElement.DecompressionEnabled = true;
            httpTransportBindingElement.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard;
            httpTransportBindingElement.KeepAliveEnabled = true;
            httpTransportBindingElement.MaxBufferSize = 2147483647;
            httpTransportBindingElement.Realm = "";
            httpTransportBindingElement.TransferMode = TransferMode.Buffered;
            httpTransportBindingElement.UnsafeConnectionNtlmAuthentication = false;
            httpTransportBindingElement.UseDefaultWebProxy = true;
            // Both transports use HTTP Digest, filled from the credentials that Username and
            // AdminPassword write into each client.
            httpTransportBindingElement.AuthenticationScheme = System.Net.AuthenticationSchemes.Digest;

            httpsTransportBindingElement.ManualAddressing = false;
            httpsTransportBindingElement.MaxBufferPoolSize = 2147483647L;
            httpsTransportBindingElement.MaxReceivedMessageSize = 2147483647L;
            httpsTransportBindingElement.AllowCookies = false;
            httpsTransportBindingElement.BypassProxyOnLocal = false;
            httpsTransportBindingElement.DecompressionEnabled = true;
            httpsTransportBindingElement.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard;
            httpsTransportBindingElement.KeepAliveEnabled = true;
            httpsTransportBindingElement.MaxBufferSize = 2147483647;
            httpsTransportBindingElement.Realm = "";
            httpsTransportBindingElement.TransferMode = TransferMode.Buffered;
            httpsTransportBindingElement.UnsafeConnectionNtlmAuthentication = false;
            httpsTransportBindingElement.UseDefaultWebProxy = true;
            httpsTransportBindingElement.AuthenticationScheme = System.Net.AuthenticationSchemes.Digest;

            CustomBinding binding = null;
            // Every client below uses this one address; the services are told apart by their SOAP
            // messages, not by URL.
            EndpointAddress endpointAddress = new EndpointAddress(UseSsl ? $"https://{Address}:{Port}/{VAPIX_SERVICE}" : $"http://{Address}:{Port}/{VAPIX_SERVICE}");
            #region PACSAxisService
            // TimeSpan(0, m, 0) is m minutes, so a MaxRequestWaitTime of 2 lets each send or
            // receive wait up to two minutes.
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.Name = "PACSAxisBinding";   
            _pacsAxisService = new PACSAxisPortClient(binding, endpointAddress);
          
            #endregion PACSAxisService

            #region AxisDoorControlService
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);                       
            binding.Name = "AxisDoorControlBinding";          
            _axisDoorService = new AxisDoorControlPortClient(binding, endpointAddress);
         
            #endregion AxisDoorControlService

            #region AxisIOService
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);           
            binding.Name = "AxisIOControlBinding";
            _axisIOService = new AxisIoPortClient(binding, endpointAddress);          
            #endregion AxisIOService

            #region AxisIDPointService
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);           
            binding.Name = "AxisIDPointBinding";
            _axisIDpointService = new DalleMex.AxisIdPointService.AxisIdPointPortClient(binding, endpointAddress);
            #endregion AxisIDPointService

            #region ScheduleService
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);           
            binding.Name = "ScheduleBinding";
            _scheduleService = new ScheduleAxisPortClient(binding, endpointAddress);
            #endregion ScheduleService

            #region EventLoggerService
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);            
            binding.Name = "EventLoggerBinding";
            _eventService = new DalleMex.EventLoggerService.EventLoggerPortClient(binding, endpointAddress);
            #endregion EventLoggerService

            #region OnvifDoorControlService
            binding = new CustomBinding(bindings);
            binding.ReceiveTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);
            binding.SendTimeout = new TimeSpan(0, AxisManager.MaxRequestWaitTime, 0);            
            binding.Name = "EventLoggerBinding";
            _onvifDoorControlService = new DalleMex.OnvifDoorControlService.DoorControlPortClient(binding, endpointAddress);
            #endregion OnvifDoorControlService

            #region Setup Services
            // Allows impersonation for digest authentication on each client; must be set before
            // any channel opens.
            _pacsAxisService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            _axisDoorService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            _axisIOService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            _axisIDpointService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            _scheduleService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            _eventService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            _onvifDoorControlService.ClientCredentials.HttpDigest.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation;
            // Mono's HTTP channel takes the digest account from ClientCredentials.UserName only: copy it across on open.
            foreach (ChannelFactory factory in new ChannelFactory[] { _pacsAxisService.ChannelFactory, _axisDoorService.ChannelFactory, _axisIOService.ChannelFactory,
                _axisIDpointService.ChannelFactory, _scheduleService.ChannelFactory, _eventService.ChannelFactory, _onvifDoorControlService.ChannelFactory })
                factory.Opening += (s, e) =>
                {
                    var credentials = ((ChannelFactory)s).Credentials;
                    credentials.UserName.UserName = credentials.HttpDigest.ClientCredential.UserName;
                    credentials.UserName.Password = credentials.HttpDigest.ClientCredential.Password;
                };

            #endregion Setup Services

            // Created with infinite due time and period, so nothing runs until Change is called;
            // each later Change schedules one run only.
            RetrieveEventTimer = new Timer(FetchEvents, null, Timeout.Infinite, Timeout.Infinite);
        }
        #endregion Constructor

        /// <summary>
        /// Sends the host's hardware model to the panel. The DOWNLOAD_ALL command calls it and then
        /// GetPanelConfiguration, so the caches reflect what was just written.
        /// </summary>
        protected abstract void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<UCommon.AccessControl.AccessPoint> doors, List<Programmable> programmables, List<SubController> subcontrollers);

        #region Public Methods
        /// <summary>
        /// Setting the name writes it into the digest credential of all seven clients. The Opening
        /// handlers copy it into UserName when each factory opens, so it should be set before the
        /// first service call.
        /// </summary>
        public override string Username
        {
            get { return _username; }
            set
            {
                _username = value;
                _pacsAxisService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisDoorService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisIOService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _axisIDpointService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _scheduleService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _eventService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
                _onvifDoorControlService.ClientCredentials.HttpDigest.ClientCredential.UserName = _username;
            }
        }

        /// <summary>
        /// Only raises the offline notification; Connected, MissedHeartbeats and the event timer
        /// keep their current values.
        /// </summary>
        public override void Disconnect()
        {
            this.ControllerOfflineMessage();
        }

        /// <summary>
        /// Writes the password into all seven digest credentials in the same way as Username, where
        /// the Opening handlers pick it up.
        /// </summary>
        public override string AdminPassword
        {
            get { return _password; }
            set
            {
                _password = value;
                _pacsAxisService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisDoorService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisIOService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _axisIDpointService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _scheduleService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _eventService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _onvifDoorControlService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
            }
        }
        #endregion Public Methods

        #region Private Methods

        #region Protected

        #region NeedsProcessQueue

        /// <summary>
        /// WaitOne(1) returns true while ProcessingCommands is set, so the result is true only when
        /// no drain is in progress and at least one command is queued.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            return (!ProcessingCommands.WaitOne(1) && _commandQueue.Count() > 0);
        }
        #endregion NeedsProcessQueue


        #region ProcessQueues

        /// <summary>
        /// Drains the command queue on the calling thread, one command at a time, while the
        /// controller stays Connected. Returns without work when the queue is empty, the panel is
        /// offline, or another drain holds ProcessingCommands.
        /// </summary>
        public override void ProcessQueues()
        {
            Stopwatch sw = new Stopwatch();
            // One GUID per drain ties together the dequeue, command and elapsed-time log lines of
            // that run.
            Guid gid = Guid.NewGuid();
            sw.Start();
            string commandString = string.Empty;
            // The check and the Set below are separate steps, so the gate relies on callers of
            // this method not racing each other.
            if (_commandQueue.Count > 0 && Connected && !ProcessingCommands.WaitOne(1))
            {
                try
                {                    
                    ProcessingCommands.Set();
                    // Connected is checked before each command, so if the heartbeat marks the
                    // panel offline mid-drain, the rest stays queued for the next drain.
                    while (_commandQueue.Count > 0 && Connected)
                    {
                        UCommand cmd = null;
                       
                        // Another consumer may have emptied the queue between the Count check and
                        // TryDequeue; a failed dequeue ends the drain.
                        if (!_commandQueue.TryDequeue(out cmd))
                            break;

                        this.Logger.Info("Controller {0} - Command Dequeued - CommandQueue Count : {1} - GUID : {2}", ControllerID, _commandQueue.Count, gid);

                        commandString = cmd.CommandType.ToString();
                        this.Logger.Info($"Controller {ControllerID} - {commandString} - GUID : {gid}");
                        ProcessSingleCommand(cmd);
                    }
                }
                catch (Exception e)
                {                    
                    this.Logger.Error(e, $"Controller : {ControllerID} - ProcessQueues()\n");
                }
                finally
                {
                    // Reset in finally so an exception in a command cannot leave the gate set and
                    // block every later drain.
                    ProcessingCommands.Reset();
                    sw.Stop();
                    // commandString holds only the last command's type, while the stopwatch covers
                    // the whole drain, so the debug line names one command but times them all.
                    if (commandString != string.Empty)
                        this.Logger.Debug($"Controller {ControllerID} - {commandString} - Elapsed Time:{sw.ElapsedMilliseconds} - GUID : {gid}");
                }
            }
        }
        #endregion ProcessQueues


        #region ProcessSingleCommand

        /// <summary>
        /// Reads typed values from cmd.Parameters by fixed keys and calls the matching method. A
        /// missing key or a wrong type throws, and the command is then only logged with its type.
        /// Unknown command types do nothing.
        /// </summary>
        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {
                switch (cmd.CommandType)
                {
                    case UCommandType.SET_TIME_ZONE:
                        bool useNTP = (bool)cmd.Parameters["useNTP"];
                        List<string> ntpServer = null;
                        ntpServer = (List<string>)cmd.Parameters["ntpServer"];
                        string timezone = (string)cmd.Parameters["timezone"];
                        SetTimeZone(ntpServer, timezone);
                        break;

                    // The panel is wiped first and the caches are reloaded afterwards, so they
                    // reflect the emptied panel rather than stale tokens.
                    case UCommandType.INIT_PANEL:
                        List<SubController> subControllerList = (List<SubController>)cmd.Parameters["subControllers"];
                        InitPanel(subControllerList);
                        GetPanelConfiguration();
                        break;

                    // The configuration is read again after the hardware download because doors,
                    // access points and IO assignments may have changed on the panel.
                    case UCommandType.DOWNLOAD_ALL:
                        List<UCommon.AccessControl.AccessPoint> doors = (List<UCommon.AccessControl.AccessPoint>)cmd.Parameters["doorConfig"];
                        List<Input> inputs = (List<Input>)cmd.Parameters["inputs"];
                        List<Output> outputs = (List<Output>)cmd.Parameters["outputs"];
                        List<Reader> readers = (List<Reader>)cmd.Parameters["readers"];
                        List<Programmable> programmables = (List<Programmable>)cmd.Parameters["programmable"];
                        List<SubController> subControllerLis = (List<SubController>)cmd.Parameters["subControllers"];
                        DownloadHardware(inputs, outputs, readers, doors, programmables, subControllerLis);
                        GetPanelConfiguration();
                        break;

                    // Both command types rebuild the full schedule set. The "additiveSchedule"
                    // entry carries SubtractiveSchedule objects, which are used as the additive
                    // holiday input.
                    case UCommandType.DOWNLOAD_TIMESCHEDULES:
                    case UCommandType.ADD_OR_MODIFY_TIMESCHEDULE:
                        List<TimeSchedule> timeSchedules = (List<TimeSchedule>)cmd.Parameters["schedules"];
                        var timeSubSchedule = (List<SubtractiveSchedule>)cmd.Parameters["additiveSchedule"];
                        AddOrModifyTimeschedule(timeSchedules,timeSubSchedule);
                        break;

                    case UCommandType.ADD_OR_MODIFY_HOLIDAY:
                        // Uses as instead of a cast, so a wrong type arrives as null rather than
                        // throwing here; the holiday method then fails inside its own try and
                        // reports SE067.
                        var subtractiveSchedules = cmd.Parameters["subtractiveSchedules"] as List<SubtractiveSchedule>;
                        var addSchedule = cmd.Parameters["additiveSchedule"] as List<SubtractiveSchedule>;

                        AddOrModifyHoliday(subtractiveSchedules, addSchedule);
                        break;

                    case UCommandType.MASK_INPUT:
                        Input input = (Input)cmd.Parameters["input"];
                        bool masking = (bool)cmd.Parameters["masking"];
                        InputMasking(input, masking);
                        break;

                    case UCommandType.MASK_DOOR_CONTACT:
                        ushort doorId = (ushort)cmd.Parameters["deviceId"];
                        DoorMaskType doorMaskType = (DoorMaskType)cmd.Parameters["masking"];
                        MaskDoorContact(doorId, doorMaskType);
                        break;

                    case UCommandType.TRIGGER_MACRO:
                        int macroId = (int)cmd.Parameters["macroId"];
                        break;
                }
            }
            catch (Exception e)
            {
                Logger.Error($"Controller {ControllerID} : ProcessSingleCommand() - Command:{cmd.CommandType}: - {e.Message} - {e.StackTrace}");
            }
        }
        #endregion ProcessSingleCommand

        /// <summary>
        /// Deletes every access controller, access point, door, door configuration, IdPoint
        /// configuration and IdPoint on the panel. All lists are read first, then removed in this
        /// order. Everything shares one try, so a failure stops all later removals and is only
        /// logged.
        /// </summary>
        protected virtual void InitPanel(List<SubController> subs)
        {
            try
            {               
                _pacsAxisService.GetAccessControllerList(null, null, out AccessController[] accessControllerList);
                _pacsAxisService.GetAccessPointList(null, null, out AccessPoint[] accessPointlList);
                _axisDoorService.GetDoorList(null, null, out Door[] doorList);
                _axisDoorService.GetDoorConfigurationList(null, null, out DoorConfiguration[] doorConfigList);
                // IdPoints are requested with a limit of 500, while the other lists pass null for
                // the limit.
                _axisIDpointService.GetIdPointList(500, null, out DalleMex.AxisIdPointService.IdPoint[] axisIDpointlist);
                _axisIDpointService.GetIdPointConfigurationList(null, null, out DalleMex.AxisIdPointService.IdPointConfiguration[] axisIDpointConfigList);
                if (accessControllerList.Length > 0)
                {
                    // Each removal sends the tokens of the whole list in a single call, and runs
                    // only when the list is non-empty.
                    string[] accessControllerNames = accessControllerList.Select(c => c.token).ToArray();
                    _pacsAxisService.RemoveAccessController(accessControllerNames);
                }
                if (accessPointlList.Length > 0)
                {
                    string[] accessPLNames = accessPointlList.Select(c => c.token).ToArray();
                    _pacsAxisService.RemoveAccessPoint(accessPLNames);
                }
                if (doorList.Length > 0)
                {
                    string[] doorNames = doorList.Select(c => c.token).ToArray();
                    _axisDoorService.RemoveDoor(doorNames);
                }
                if (doorConfigList.Length > 0)
                {
                    string[] doorConfigNames = doorConfigList.Select(c => c.token).ToArray();
                    _axisDoorService.RemoveDoorConfiguration(doorConfigNames);
                }
                if (axisIDpointConfigList.Length > 0)
                {
                    string[] IdPointConfigNames = axisIDpointConfigList.Select(c => c.token).ToArray();
                    _axisIDpointService.RemoveIdPointConfiguration(IdPointConfigNames);
                }

                if (axisIDpointlist.Length > 0)
                {
                    string[] IdPointNames = axisIDpointlist.Select(c => c.token).ToArray();
                    _axisIDpointService.RemoveIdPoint(IdPointNames);
                }
               
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Heartbeat: reads the panel's date, time and zone. On success it refreshes the panel
        /// zone, brings the controller online if needed and raises SE100. On an empty reply it
        /// counts a missed heartbeat and may take the controller offline.
        /// </summary>
        internal void GetSystemDateTime()
        {
            // Guard against overlapping heartbeats; see GetTimeRequested.
            if (GetTimeRequested.WaitOne(1))
                return;

            try
            {
                GetTimeRequested.Set();
                string url = $"{(UseSsl ? "https" : "http")}://{Address}:{Port}/axis-cgi/time.cgi";

                JObject param = new JObject();
                param.Add(new JProperty("apiVersion", "1.0"));
                param.Add(new JProperty("method", "getDateTimeInfo"));
                var postJSONString = param;

                // The JSON body is {"apiVersion":"1.0","method":"getDateTimeInfo"} posted to
                // time.cgi; an empty or null reply is treated as a missed heartbeat.
                var resultString = ChilkatHttpPostJson($"GetSystemDateTime()", url, postJSONString.ToString(), 5, 5);
                if (!string.IsNullOrEmpty(resultString))
                {
                    var resultObject = JObject.Parse(resultString);

                    // localDateTime is parsed with the host culture and later converted into the
                    // panel zone for the SE100 event time.
                    DateTime panelTime = DateTime.Parse(resultObject["data"]["localDateTime"].ToString());

                    var panelTimeZone = resultObject["data"]["timeZone"];
                    // Without a zone in the reply the method returns after only parsing the time:
                    // no event, no online transition, and MissedHeartbeats is not reset.
                    if (panelTimeZone == null)
                    {
                        Logger.Error($"Controller [{ControllerID}] - Could not find IANA timezone. Please set in Axis Web UI.");
                        return;
                    }
                    // An empty zone string keeps the previous TimeZoneString, so one blank reply
                    // does not wipe a known zone.
                    if (!panelTimeZone.Equals(TimeZoneString) && !string.IsNullOrEmpty(panelTimeZone.ToString()))
                        TimeZoneString = panelTimeZone.ToString();

                    // Must run before FetchEvents is started below, since every event time
                    // conversion uses PanelTimeZone.
                    PanelTimeZone = UCommon.UConverter.IANAToWindowsTimeZone(TimeZoneString);

                    // ConvertTime interprets panelTime by its DateTime Kind and returns it in the
                    // panel zone.
                    panelTime = TimeZoneInfo.ConvertTime(panelTime, PanelTimeZone);

                    UEventArgs e = new UEventArgs()
                    {
                        ControllerID = ControllerID,
                        Source = EventSource.Controller,
                        EventTime = panelTime,
                        EventCode = "SE100"
                    };

                    // Device details are fetched while the serial number is unknown and on every
                    // offline-to-online transition.
                    if (string.IsNullOrEmpty(SerialNumber) || !Connected)
                        GetControllerInfo();

                    // Online transition: credential statistics and configuration are reported
                    // first, then the online messages, then Connected is set and the first event
                    // poll is scheduled EVENT_POLL_INTERVAL later.
                    if (!Connected)
                    {
                        GetCredentialStats();
                        GetPanelConfiguration();
                        this.ControllerOnlineMessage();
                        this.SubcontrollerOnlineMessage(0);
                        Connected = true;
                        RetrieveEventTimer.Change(EVENT_POLL_INTERVAL, Timeout.Infinite);
                    }
                    RaiseEvent(e);
                    MissedHeartbeats = 0;
                }
                else
                {
                    // With MAX_MISSED_HEARTBEATS at 3, the counter reaching 4 while Connected
                    // takes the controller offline and stops the event timer. Once offline,
                    // further empty replies only raise the count.
                    MissedHeartbeats++;
                    if (MissedHeartbeats > MAX_MISSED_HEARTBEATS && Connected)
                    {
                        Connected = false;
                        ControllerOfflineMessage();
                        SubcontrollerOfflineMessage(0);
                        RetrieveEventTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    }
                }
            }
            catch (Exception e)
            {
                // Exceptions count as missed heartbeats, but the offline transition is only
                // decided in the empty-reply branch above.
                MissedHeartbeats++;
                Logger.Error(e);
            }
            finally
            {
                // Reset in finally so the next heartbeat is never blocked after a failure.
                GetTimeRequested.Reset();
            }
        }

        /// <summary>
        /// Sends two posts to time.cgi: first setDateTime with the host's current UTC time in
        /// yyyy-MM-ddTHH:mm:ssZ form, then setTimeZone with the given name. An exception in the
        /// first post skips the second, and both are only logged.
        /// </summary>
        protected void SetTimeZone(List<string>ntpServer, string timeZone)
        {
            try
            {
                string url = $"{(UseSsl ? "https" : "http")}://{Address}:{Port}/axis-cgi/time.cgi";

                JObject param = new JObject();
                param.Add(new JProperty("apiVersion", "1.0"));
                param.Add(new JProperty("context", "DraroNex Set DateTime"));
                param.Add(new JProperty("method", "setDateTime"));

                JObject parms = new JObject();
                parms.Add(new JProperty("dateTime", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")));
                param.Add("params", parms);

                var resultString = ChilkatHttpPostJson($"SetTimeZone(datetime)", url, param.ToString(), 5, 5);

                url = $"{(UseSsl ? "https" : "http")}://{Address}:{Port}/axis-cgi/time.cgi";

                param = new JObject();
                param.Add(new JProperty("apiVersion", "1.0"));
                param.Add(new JProperty("method", "setTimeZone"));

                parms = new JObject();
                parms.Add(new JProperty("timeZone", timeZone));
                param.Add("params", parms);

                resultString = ChilkatHttpPostJson($"SetTimeZone(timezone)", url, param.ToString(), 5, 5);
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// Reads the MAC address, firmware version and serial number through param.cgi and raises
        /// SE099 with whatever was found in ExtraData. Other keys in the reply are ignored, and an
        /// empty reply raises nothing.
        /// </summary>
        protected void GetControllerInfo()
        {
            try
            {
                string url = $"{(UseSsl ? "https" : "http")}://{Address}:{Port}/axis-cgi/param.cgi?action=list&group=root.Properties.System.SerialNumber,root.Network.eth0.MACAddress,root.Network.eth0.IPAddress,root.Properties.Firmware.Version,root.Brand.ProdFullName";
                int responseCode = -1;
                var resultString = ChilkatHttpGet("GetControllerInfo()", url, 5,5,out responseCode);
                // The reply is key=value lines; each line is split on '=' and its first part is
                // matched against the full parameter names requested.
                char[] equalSplitter = { '=' };
                if (!string.IsNullOrEmpty(resultString))
                {
                    var timestamp = DateTime.Now;
                    // A value that itself contains '=' is cut at that sign, since only
                    // keyAndValue[1] is read.
                    var lines = resultString.Split(new[] { "\n" }, StringSplitOptions.RemoveEmptyEntries);
                    UEventArgs args = new UEventArgs()
                    {
                        ControllerID = ControllerID,
                        SubControllerID = 0,
                        EventCode = "SE099", // Panel Information Retrieved
                        EventTime = timestamp,
                        Source = EventSource.Controller,
                        UnixTimeMillis = (long)UConverter.DateTimeToEpochTime(timestamp)
                    };

                    foreach (var line in lines)
                    {
                        var keyAndValue = line.Split(equalSplitter);
                        var controllerInfo = keyAndValue[0];
                        switch (controllerInfo)
                        {
                            case "root.Network.eth0.MACAddress":
                                MacAddress = keyAndValue[1];
                                args.ExtraData.Add("MacAddress", MacAddress);
                                break;

                            case "root.Properties.Firmware.Version":
                                Version firmware = null;
                                // A firmware string that does not parse leaves Firmware null and
                                // adds no FirmwareVersion entry.
                                Firmware = (Version.TryParse(keyAndValue[1], out firmware)) ? firmware : null;
                                if (Firmware != null)
                                {
                                    args.ExtraData.Add("FirmwareVersion", Firmware.ToString());
                                }
                                break;

                            case "root.Properties.System.SerialNumber":
                                // An empty serial number is stored as string.Empty, so the
                                // heartbeat keeps calling this method.
                                SerialNumber = (!string.IsNullOrEmpty(keyAndValue[1])) ? keyAndValue[1] : string.Empty;
                                args.ExtraData.Add("SerialNumber", SerialNumber);
                                break;
                        }
                    }
                    RaiseEvent(args);
                }
            }
            catch (Exception e)
            {
                Logger.Error(e, $"Controller {ControllerID}  - GetControllerInfo() : ");
            }
        }

        /// <summary>
        /// Reloads the cached doors, door configurations, access points and IO assignments, then,
        /// per door, raises events describing contact state, relay state and reader mode. Any
        /// exception, including one from a single door, stops the whole pass with a generic error
        /// log.
        /// </summary>
        protected virtual void GetPanelConfiguration()
        {
            try
            {
                // These caches are replaced here and read by FetchEvents on the timer thread.
                _axisDoorService.GetDoorList(null, null, out _doors);
                _axisDoorService.GetDoorConfigurationList(null, null, out _doorConfigList);
                _pacsAxisService.GetAccessPointList(null, null, out _accessPoints);
                _ioAssign = _axisIOService.GetIoAssignmentList();
                _ioUserAssign = _axisIOService.GetIoUserInfoList();

                foreach (var door in _doors)
                {
                    // Each door costs one GetDoorState call; the state drives both the contact
                    // event and the relay and reader events below.
                    DalleMex.OnvifDoorControlService.DoorState state = _onvifDoorControlService.GetDoorState(door.token);
                    // Picks the first IO assignment that lists this door among its users and also
                    // lists some user with DoorOpenMonitor usage. The two Any checks are
                    // independent of each other.
                    IoAssignment door_contact = _ioAssign.FirstOrDefault(x => x.IoUser != null ? x.IoUser.Any(z => z.token.Equals(door.token, StringComparison.InvariantCultureIgnoreCase)) && x.IoUser.Any(z => z.Usage.Equals("DoorOpenMonitor", StringComparison.InvariantCultureIgnoreCase)) : false);
                    if (door_contact != null)
                    {
                        UInt32 io_number = 0;
                        switch (PanelType)
                        {
                            case UnityPanelType.AXIS_A1SL1:
                                // On AXIS_A1SL1 the number comes from the IO name after its first
                                // two characters: "IO5" gives 5, and 5 ≤ 6 maps to 1; "IO11" gives
                                // 11, which maps to 11 − 8 = 3.
                                io_number = UInt32.Parse(door_contact.IoName.Substring(2));
                                io_number = (io_number <= 6) ? (io_number - 4) : (io_number - 8);
                                break;

                            case UnityPanelType.AXIS_A1SK1:
                                io_number = 1;
                                break;
                        }
                        // SE200 reports the contact on AUX_IO with "0" for Closed, "1" for Open
                        // and "7" for Fault; other physical states raise nothing.
                        switch (state.DoorPhysicalState)
                        {
                            case DalleMex.OnvifDoorControlService.DoorPhysicalState.Closed:
                                RaiseSingleEvent(ControllerID, 0, io_number, EventSource.AUX_IO, "SE200", "0", DateTime.Now);
                                break;

                            case DalleMex.OnvifDoorControlService.DoorPhysicalState.Open:
                                RaiseSingleEvent(ControllerID, 0, io_number, EventSource.AUX_IO, "SE200", "1", DateTime.Now);
                                break;

                            case DalleMex.OnvifDoorControlService.DoorPhysicalState.Fault:
                                RaiseSingleEvent(ControllerID, 0, io_number, EventSource.AUX_IO, "SE200", "7", DateTime.Now);
                                break;
                        }
                    }

                    // Reader access points of this door are those whose token contains "Reader",
                    // compared without case.
                    var aplist = _accessPoints.Where(z => z.Entity == door.token && z.token.IndexOf("Reader", StringComparison.InvariantCultureIgnoreCase) != -1);

                    // The door's relay is the first IO assignment named relay… that lists this
                    // door as a user; without one, the relay number stays 0.
                    IoAssignment iorelay = _ioAssign.FirstOrDefault(x => x.IoName.StartsWith("relay") && x.IoUser != null && x.IoUser.Any(z => z.token.Equals(door.token, StringComparison.InvariantCultureIgnoreCase)));
                    uint doorrelaynumber = 0;
                    if (iorelay != null)
                    {
                        switch (this.PanelType)
                        {
                            case UnityPanelType.AXIS_A1SL1:
                                // "relay2" becomes 2 after removing "relay".
                                doorrelaynumber = UInt32.Parse(iorelay.IoName.Replace("relay", ""));
                                break;
                            case UnityPanelType.AXIS_A1SK1:
                                doorrelaynumber = 1;
                                break;
                            default:
                                break;
                        }
                    }

                    // SE201 reports the relay on OUTPUT with "1" when the door mode is Unlocked
                    // and "0" otherwise; an unlocked door raises RI902 on each of its readers.
                    if (state.DoorMode == DalleMex.OnvifDoorControlService.DoorMode.Unlocked)
                    {
                        RaiseSingleEvent(ControllerID, 0, doorrelaynumber, EventSource.OUTPUT, "SE201", "1", DateTime.Now);
                        foreach (var reader in aplist)
                        {
                            // Reader numbers come from descriptions such as "R3", which gives 3
                            // after trimming leading 'R' characters; a description that is not R
                            // plus digits throws and ends the pass.
                            uint readerNumber = UInt32.Parse(reader.Description.TrimStart(new char[] { 'R' }));
                            RaiseSingleEvent(ControllerID, 0, readerNumber, EventSource.Reader, "RI902", String.Empty, DateTime.Now);
                        }
                    }
                    else
                    {
                        RaiseSingleEvent(ControllerID, 0, doorrelaynumber, EventSource.OUTPUT, "SE201", "0", DateTime.Now);
                        foreach (var reader in aplist)
                        {
                            uint readerNumber = UInt32.Parse(reader.Description.TrimStart(new char[] { 'R' }));
                            // Checked in order: card and PIN gives RI907; a card-only profile
                            // together with PIN_ONLY gives RI908 and skips to the next reader;
                            // otherwise card-only gives RI905, PIN-only RI906 and facility code
                            // RI904. A reader with none of these raises nothing.
                            if (reader.AuthenticationProfile.Contains(AxisConstants.CARD_AND_PIN.token) || reader.AuthenticationProfile.Contains(AxisConstants.CARD_AND_PIN_NO_FACILITY.token))
                            {
                                RaiseSingleEvent(ControllerID, 0, readerNumber, EventSource.Reader, "RI907", String.Empty, DateTime.Now);
                            }
                            else if (reader.AuthenticationProfile.Contains(AxisConstants.CARD_ONLY.token) || reader.AuthenticationProfile.Contains(AxisConstants.CARD_ONLY_NO_FACILITY.token))
                            {
                                if (reader.AuthenticationProfile.Contains(AxisConstants.PIN_ONLY.token))
                                {
                                    RaiseSingleEvent(ControllerID, 0, readerNumber, EventSource.Reader, "RI908", String.Empty, DateTime.Now);
                                    continue;
                                }
                            }
                            if (reader.AuthenticationProfile.Contains(AxisConstants.CARD_ONLY.token) || reader.AuthenticationProfile.Contains(AxisConstants.CARD_ONLY_NO_FACILITY.token))
                            {
                                RaiseSingleEvent(ControllerID, 0, readerNumber, EventSource.Reader, "RI905", String.Empty, DateTime.Now);
                            }
                            else if (reader.AuthenticationProfile.Contains(AxisConstants.PIN_ONLY.token))
                            {
                                RaiseSingleEvent(ControllerID, 0, readerNumber, EventSource.Reader, "RI906", String.Empty, DateTime.Now);
                            }
                            else if (reader.AuthenticationProfile.Contains(AxisConstants.FACILITY_CODE.token))
                            {
                                RaiseSingleEvent(ControllerID, 0, readerNumber, EventSource.Reader, "RI904", String.Empty, DateTime.Now);
                            }
                        }
                    }
                } // end of for loop for processing Axis door                
            }
            catch (Exception)
            {
                Logger.Error($"Controller [{ControllerID}] - Could not retrieve configuration for the panel.");
            }
        }

        /// <summary>
        /// Turns host access levels into panel access profiles. It removes every profile on the
        /// panel except rexEnablerAccessProfile, uploads the new ones in batches, and raises SE068
        /// on success or SE069 on any exception.
        /// </summary>
        protected override void AccessLevels(List<AccessLevel> acl)
        {
            UEventArgs args = new UEventArgs()
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                EventCode = "SE068",
                EventTime = DateTime.Now,
                Source = EventSource.Controller
            };
            // Every profile gets the standard_always schedule at profile level; the time limits
            // come from the per-access-point policies.
            var defaultSchedule = new string[] { "standard_always" };
            
            var accessProfilesToDownload = new List<AccessProfile>();

            try
            {
                foreach (var al in acl)
                {
                    var accessPolicies = new List<DalleMex.PACSAxisService.AccessPolicy>();

                    // TimeAndDoors maps a schedule ID to a reader name; grouping by reader
                    // collects all schedule IDs for each reader. For example {3: "Lobby R2", 5:
                    // "Lobby R2"} gives "Lobby R2" → [3, 5].
                    Dictionary<string, List<ushort>> readerToScheduleDic = new Dictionary<string, List<ushort>>();
                    foreach (var ts in al.TimeAndDoors)
                    {
                        var scheduleId = ts.Key;
                        var readerName = ts.Value;

                        List<ushort> scheduleIds = null;
                        if (readerToScheduleDic.TryGetValue(readerName, out scheduleIds))
                        {
                            scheduleIds.Add(scheduleId);
                        }
                        else
                        {
                            readerToScheduleDic.Add(readerName, new List<ushort>() { scheduleId });
                        }
                    }

                    accessPolicies = new List<DalleMex.PACSAxisService.AccessPolicy>();

                    foreach (var readerName in readerToScheduleDic.Keys)
                    {
                        var schedule = new List<string>();

                        // Keeps the text from the first capital R, so "Lobby R2" becomes "R2" to
                        // match an access point Description. A name without "R" makes Substring
                        // throw, which aborts the whole method with SE069.
                        string readerNumber = readerName.Substring(readerName.IndexOf("R"));

                        var accPoint = _accessPoints.FirstOrDefault(z => z.Description.Equals(readerNumber,StringComparison.InvariantCultureIgnoreCase));
                        // Readers with no matching access point get no policy, and the profile is
                        // still created without them.
                        if (accPoint != null)
                        {
                            string doorToken = accPoint.Entity;

                            foreach (var scheduleId in readerToScheduleDic[readerName])
                            {
                                // Each schedule ID adds three schedule tokens; ID 4 adds
                                // time_schedule_4, holiday_time_schedule_4 and
                                // holiday_additive_time_schedule_4, the names
                                // AddOrModifyTimeschedule creates.
                                schedule.AddRange(new string[] { $"time_schedule_{scheduleId}"
                                                               , $"holiday_time_schedule_{scheduleId}"
                                                               , $"holiday_additive_time_schedule_{scheduleId}" });
                            }

                            // The policy goes to every access point of the same door, not only the
                            // matched reader, and all of them share one schedule array.
                            var accPoints = _accessPoints.Where(z => z.Entity.Equals(doorToken, StringComparison.InvariantCultureIgnoreCase));
                            if (accPoints != null)
                            {
                                var scheduleArray = schedule.ToArray();
                                foreach (var apStrings in accPoints)
                                {
                                    accessPolicies.Add(new DalleMex.PACSAxisService.AccessPolicy() { AccessPoint = apStrings.token, Schedule = scheduleArray });
                                }
                            }
                        }
                    }

                    // The token Access_Level_<id> is the same name AddOrModifyUsers puts into each
                    // credential's access profiles.
                    var accessLevelString = "Access_Level_" + al.AccessLevelID.ToString();

                    // An empty name becomes "ACL <id>"; name and description are cut to 63
                    // characters.
                    accessProfilesToDownload.Add(new AccessProfile()
                    {
                        Enabled = true,
                        token = accessLevelString,
                        Schedule = defaultSchedule,
                        Name = (al.Name == string.Empty ? "ACL " + al.AccessLevelID.ToString() : al.Name).TruncateToLength(63),
                        Description = al.Description.TruncateToLength(63),
                        AccessPolicy = accessPolicies.ToArray()
                    });
                }

                //logic to remove
                AccessProfileInfo[] accProfileInfo = null;
                // One call asks for up to 300 profiles; profiles beyond that page are not read and
                // so are not removed.
                _pacsAxisService.GetAccessProfileInfoList(300, null, out accProfileInfo);
                // rexEnablerAccessProfile is kept; every other profile on the panel is deleted
                // before the upload.
                var axisAccessLevelTokens = accProfileInfo.Where(x => !x.Name.Equals("rexEnablerAccessProfile")).Select(z => z.token);

                if (axisAccessLevelTokens != null && axisAccessLevelTokens.Count() > 0)
                    _pacsAxisService.RemoveAccessProfile(axisAccessLevelTokens.ToArray());

                var doneList = new List<string>();
                var upload = 0;
                var index = 0;
                // Uploads 20 profiles per call; 45 profiles go as 20, 20 and 5.
                if (accessProfilesToDownload.Count > 0)
                { 
                    do
                    {
                        upload = (((index + 20) > accessProfilesToDownload.Count) ? (accessProfilesToDownload.Count - index) : 20);
                        doneList.AddRange(_pacsAxisService.SetAccessProfile(accessProfilesToDownload.GetRange(index, upload).ToArray()));
                        index += upload;
                    }
                    while (index < accessProfilesToDownload.Count);
                }
            }
            catch (Exception e)
            {
                Logger.Error(e, $"Controller [{ControllerID}] - AccessLevels()");
                args.EventCode = "SE069";                
            }           
            // The event is raised whether or not an exception occurred, with SE069 replacing SE068
            // on failure.
            RaiseEvent(args);
        }

        protected override void AddOrModifyHoliday(List<Holiday> holidays)
        {
            
        }

        /// <summary>
        /// Rewrites every holiday_time_schedule_* and holiday_additive_time_schedule_* on the
        /// panel. Existing ones are first reset to empty calendars, then filled from the
        /// subtractive and additive lists, with missing IDs created. Both lists are written back
        /// with SetSchedule. Success raises SE066 and any exception raises SE067.
        /// </summary>
        protected void AddOrModifyHoliday(List<SubtractiveSchedule> subSchedules, List<SubtractiveSchedule> addSchedule)
        {
            UEventArgs args = new UEventArgs()
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = EventSource.Controller,
                EventCode = "SE066"
            };

            try
            {
                _scheduleService.GetScheduleList(null, null, out Schedule[] scheduleList);

                // Schedules are matched by token prefix, so only the holiday and additive
                // schedules made by this class are touched.
                var holidaySchedules = scheduleList.Where(x => x.token.StartsWith("holiday_time_schedule_")).ToList();

                //clear all additional schedules and creating a base line calendar
                //updated only if there is holiday schedule time intervals
                var additionalSchedules = scheduleList.Where(x => x.token.StartsWith("holiday_additive_time_schedule_")).ToList();

                // Resetting first means an ID absent from the new lists ends up with an empty
                // calendar rather than old holidays.
                holidaySchedules.ForEach(z =>
                {
                    z.ExceptionScheduleDefinition = "BEGIN:VCALENDAR\nPRODID:\nVERSION:2.0\nEND:VCALENDAR\n";


                });

                additionalSchedules.ForEach(z =>
                {
                    z.ScheduleDefinition = "BEGIN:VCALENDAR\nPRODID:\nVERSION:2.0\nEND:VCALENDAR\n";
                });

                // Each subtractive schedule becomes one VCALENDAR holding a VEVENT per holiday,
                // stored as the exception definition of holiday_time_schedule_<ID>.
                foreach (SubtractiveSchedule s in subSchedules)
                {
                    var targetSchedule = holidaySchedules.FirstOrDefault(x => x.token.Equals($"holiday_time_schedule_{s.ScheduleID}"));

                    StringBuilder sb = new StringBuilder();
                    sb.Append("BEGIN:VCALENDAR\n");
                    sb.Append("PRODID:\n");
                    sb.Append("VERSION:2.0\n");
                    foreach (var holiday in s.Holidays)
                    {
                        sb.Append(BuildICalendarEvent(holiday));
                    }
                    sb.Append("END:VCALENDAR\n");

                    // A schedule not yet on the panel is created here; its ScheduleDefinition is
                    // left unset.
                    if (targetSchedule == null)
                    {
                        targetSchedule = new Schedule()
                        {
                            Name = $"Holiday Schedule {s.ScheduleID}",
                            Description = $"Holiday Schedule {s.ScheduleID}",
                            token = $"holiday_time_schedule_{s.ScheduleID}",
                            ExceptionScheduleDefinition = sb.ToString(),
                        };

                        holidaySchedules.Add(targetSchedule);
                    }
                    else
                    {
                        targetSchedule.ExceptionScheduleDefinition = sb.ToString();
                    }
                }

                StringBuilder calendarBuilder = new StringBuilder();
                // Each additive schedule becomes a calendar of events with explicit dates, stored
                // as the regular ScheduleDefinition of holiday_additive_time_schedule_<ID>.
                foreach (var s in addSchedule)
                {
                    var addtivieSched = additionalSchedules.FirstOrDefault(x => x.token.Equals($"holiday_additive_time_schedule_{s.ScheduleID}"));
                    if (addtivieSched == null)
                    {
                        addtivieSched = new Schedule()
                        {
                            Name = $"Holiday Additive Schedule {s.ScheduleID}",
                            Description = $"Holiday Additive Schedule {s.ScheduleID}",
                            token = $"holiday_additive_time_schedule_{s.ScheduleID}",
                        };
                        additionalSchedules.Add(addtivieSched);
                    }

                    calendarBuilder.Append("BEGIN:VCALENDAR\n");
                    calendarBuilder.Append("PRODID:\n");
                    calendarBuilder.Append("VERSION:2.0\n");
                    List<ICalendarEvent> eventList = new List<ICalendarEvent>();
                    foreach (var holiday in s.Holidays)
                    {                     
                        List<string> dates = new List<string>();
                        // The loop runs to NumberOfDays inclusive, so NumberOfDays = 2 lists the
                        // start day and the next two days: three yyyyMMdd strings.
                        for (int i = 0; i <= holiday.NumberOfDays; i++)
                        {
                            dates.Add(holiday.StartDate.AddDays(i).ToString("yyyyMMdd"));
                        }

                        foreach (var interval in holiday.Intervals)
                        {
                            // Intervals with the same ID across holidays share one event, so its
                            // recurrence dates build up across all holidays of this schedule.
                            var calendarEvent = eventList.FirstOrDefault(z => z.Summary.Equals($"interval_{interval.IntervalID}", StringComparison.InvariantCultureIgnoreCase));
                            if (calendarEvent == null)
                            {
                                calendarEvent = new ICalendarEvent()
                                {
                                    Summary = $"interval_{interval.IntervalID}",
                                    DTStart = new DateTime(1970, 1, 1,interval.StartTime/100, interval.StartTime % 100, 59),
                                    DTEnd = new DateTime(1970, 1, 1,interval.StopTime/100, interval.StopTime % 100, 59)
                                };
                                eventList.Add(calendarEvent);                             
                            }
                            calendarEvent.RecurrenceDate.AddRange(dates);                           
                        }
                    }
                    foreach (var ics in eventList)
                    {
                        calendarBuilder.Append(ics.ToString());
                    }

                    calendarBuilder.Append("END:VCALENDAR\n");
                    // The exception part is cleared so that only the explicit dates define when
                    // the additive schedule applies.
                    addtivieSched.ExceptionScheduleDefinition = string.Empty;
                    addtivieSched.ScheduleDefinition = calendarBuilder.ToString();

                    // The builder is shared across schedules and is cleared after each one.
                    calendarBuilder.Clear();
                }

                // Holiday schedules are written in one call and additive schedules in a second.
                _scheduleService.SetSchedule(holidaySchedules.ToArray());
                _scheduleService.SetSchedule(additionalSchedules.ToArray());

            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                args.EventCode = "SE067";              
                
            }
            args.EventTime = DateTime.Now;
            RaiseEvent(args);
        }

        protected override void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules)
        {
            
        }

        /// <summary>
        /// Rebuilds the panel's time schedules from the host list. Each schedule ID gets a weekly
        /// time_schedule_N and a holiday_additive_time_schedule_N, plus a holiday_time_schedule_N
        /// if the panel lacks one. Everything is written in one SetSchedule call, and panel
        /// schedules no longer referenced are removed. Raises SE064 on success and SE065 on any
        /// exception.
        /// </summary>
        protected void AddOrModifyTimeschedule(List <TimeSchedule> timeSchedules, List<SubtractiveSchedule>addSchedules)
        {
            UEventArgs args = new UEventArgs()
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = EventSource.Controller,
                EventCode = "SE064"
            };
            StringBuilder timescheduleDefinition;
            try
            {
                timescheduleDefinition = new StringBuilder();

                List<Schedule> updateSchedule = new List<Schedule>();
               
                _scheduleService.GetScheduleList(null, null, out Schedule[] scheduleList);

                // Starts as every schedule token on the panel except standard_always; tokens still
                // in the list at the end are deleted.
                var scheduleNames = scheduleList.Select(z => z.token).ToList();

                scheduleNames.Remove("standard_always");
               
                foreach (var ts in timeSchedules)
                {
                    // The weekly schedule: one VEVENT per interval inside a VCALENDAR, with no
                    // exception definition.
                    Schedule schedule = new Schedule();
                    schedule.Name = ts.Name.TruncateToLength(63);
                    schedule.Description = ts.Description.TruncateToLength(63);
                    schedule.ExceptionScheduleDefinition = string.Empty;
                    schedule.token = "time_schedule_" + ts.ScheduleID;

                    timescheduleDefinition.Append("BEGIN:VCALENDAR\n");
                    timescheduleDefinition.Append("PRODID:\n");
                    timescheduleDefinition.Append("VERSION:2.0\n");
                    // Intervals with no weekday set add nothing, since BuildICalendar returns an
                    // empty string for them.
                    ts.Intervals.ForEach(interval => timescheduleDefinition.Append(BuildICalendar(interval)));
                    timescheduleDefinition.Append("END:VCALENDAR\n");
                    schedule.ScheduleDefinition = timescheduleDefinition.ToString();

                    timescheduleDefinition.Clear();

                    updateSchedule.Add(schedule);
                    //holiday additive builder
                    var stSchedule = addSchedules.FirstOrDefault(z => z.ScheduleID == ts.ScheduleID);

                    // When the host has additive holidays for this ID, the additive schedule is
                    // rebuilt from them the same way as in AddOrModifyHoliday; otherwise it is
                    // written as an empty calendar.
                    if (stSchedule != null)
                    {
                        schedule = new Schedule()
                        {
                            Name = $"Holiday Additive Schedule {ts.ScheduleID}",
                            Description = $"Holiday Additive Schedule {ts.ScheduleID}",
                            token = $"holiday_additive_time_schedule_{ts.ScheduleID}"
                        };                    

                        timescheduleDefinition.Append("BEGIN:VCALENDAR\n");
                        timescheduleDefinition.Append("PRODID:\n");
                        timescheduleDefinition.Append("VERSION:2.0\n");

                        List<ICalendarEvent> eventList = new List<ICalendarEvent>();
                        foreach (var holiday in stSchedule.Holidays)
                        {
                            List<string> dates = new List<string>();
                            for (int i = 0; i <= holiday.NumberOfDays; i++)
                            {
                                dates.Add(holiday.StartDate.AddDays(i).ToString("yyyyMMdd"));
                            }
                            foreach (var interval in holiday.Intervals)
                            {
                                var calendarEvent = eventList.FirstOrDefault(z => z.Summary.Equals($"interval_{interval.IntervalID}", StringComparison.InvariantCultureIgnoreCase));

                                if (calendarEvent == null)
                                {
                                    calendarEvent = new ICalendarEvent()
                                    {
                                        Summary = $"interval_{interval.IntervalID}",
                                        DTStart = new DateTime(1970, 1, 1, interval.StartTime / 100, interval.StartTime % 100, 59),
                                        DTEnd = new DateTime(1970, 1, 1, interval.StopTime / 100, interval.StopTime % 100, 59)
                                    };

                                    eventList.Add(calendarEvent);
                                }

                                calendarEvent.RecurrenceDate.AddRange(dates);
                            }                           
                        }
                        
                        foreach (var ical in eventList)
                        {
                            timescheduleDefinition.Append(ical.ToString());
                        }
                        timescheduleDefinition.Append("END:VCALENDAR\n");

                        schedule.ExceptionScheduleDefinition = string.Empty;
                        schedule.ScheduleDefinition = timescheduleDefinition.ToString();

                        updateSchedule.Add(schedule);

                        timescheduleDefinition.Clear();
                    }
                    else
                    {
                        // An empty additive calendar is still written so that the token referenced
                        // by AccessLevels always exists.
                        schedule = new Schedule()
                        {
                            Name = $"Holiday Additive Schedule {ts.ScheduleID}",
                            Description = $"Holiday Additive Schedule {ts.ScheduleID}",
                            token = $"holiday_additive_time_schedule_{ts.ScheduleID}"
                        };

                        timescheduleDefinition.Append("BEGIN:VCALENDAR\n");
                        timescheduleDefinition.Append("PRODID:\n");
                        timescheduleDefinition.Append("VERSION:2.0\n");
                        timescheduleDefinition.Append("END:VCALENDAR\n");

                        schedule.ExceptionScheduleDefinition = string.Empty;
                        schedule.ScheduleDefinition = timescheduleDefinition.ToString();

                        updateSchedule.Add(schedule);

                        timescheduleDefinition.Clear();
                    }

                    //holiday schedule

                    if (!scheduleList.Any(t => t.token == $"holiday_time_schedule_{ts.ScheduleID}"))
                    {
                        // A holiday schedule is created only when missing, so holiday exceptions
                        // already written by AddOrModifyHoliday are not overwritten here.
                        schedule = new Schedule();
                        schedule.Name = (ts.Name + " Holiday Schedule").TruncateToLength(63);
                        schedule.Description = ts.Description.TruncateToLength(63);
                        schedule.token = $"holiday_time_schedule_{ts.ScheduleID}";

                        timescheduleDefinition.Append("BEGIN:VCALENDAR\n");
                        timescheduleDefinition.Append("PRODID:\n");
                        timescheduleDefinition.Append("VERSION:2.0\n");
                        timescheduleDefinition.Append("END:VCALENDAR\n");

                        schedule.ExceptionScheduleDefinition = timescheduleDefinition.ToString();
                        schedule.ScheduleDefinition = string.Empty;

                        updateSchedule.Add(schedule);

                        timescheduleDefinition.Clear();
                    }

                    // The three tokens of each kept ID are taken off the removal list.
                    scheduleNames.Remove($"time_schedule_{ts.ScheduleID}");
                    scheduleNames.Remove($"holiday_additive_time_schedule_{ts.ScheduleID}");
                    scheduleNames.Remove($"holiday_time_schedule_{ts.ScheduleID}");
                }

                // All new and changed schedules go in a single call, before the removal, so
                // policies never point at a token that was just deleted.
                _scheduleService.SetSchedule(updateSchedule.ToArray());
                //clear

                if (scheduleNames.Count > 0)
                {
                    _scheduleService.RemoveSchedule(scheduleNames.ToArray());       
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                args.EventCode = "SE065";                
            }
            args.EventTime = DateTime.Now;
            RaiseEvent(args);           
        }

        /// <summary>
        /// Deletes the panel credentials of every credential of the given people, using each
        /// credential ID as the token; nothing is sent when the list is empty. Any exception is
        /// only logged.
        /// </summary>
        protected void RemoveUsers(List<Personnel> user)
        {            
            try
            {
                List<string> removeListOfCredentialIDs = new List<string>();
                foreach (var u in user)
                {
                    foreach (AccessCredential cred in u.Credentials)
                    {
                        string credid = cred.ID.ToString();
                        if (!string.IsNullOrEmpty(credid))
                            removeListOfCredentialIDs.Add(credid);
                    }
                }

                if (removeListOfCredentialIDs.Count > 0)
                    _pacsAxisService.RemoveCredential(removeListOfCredentialIDs.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Error(ex);                             
            }
        }

        /// <summary>
        /// Builds one panel credential per host credential, keyed by credential ID. On a full
        /// download it reads every panel credential page, drops unchanged ones, and deletes panel
        /// tokens the host no longer has. The rest are uploaded 40 at a time. SE062 or SE063 is
        /// raised only for full downloads, and credential statistics are always reported
        /// afterwards.
        /// </summary>
        protected override void AddOrModifyUsers(List<Personnel> user, bool isFullDownload = false)
        {
            UEventArgs args = new UEventArgs()
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = EventSource.Controller,
                EventCode = string.Empty
            };

            try
            {
                // Keyed by token so the full-download comparison can look up each panel credential
                // directly.
                Dictionary<string, Credential> downloadCredentialList = new Dictionary<string, Credential>();

                var tempCAP = new List<CredentialAccessProfile>();
                var tempAttributes = new List<DalleMex.PACSAxisService.Attribute>();
                var tempIDData = new List<IdData>();
              
                foreach(Personnel p in user)
                {
                    // The access profile list is rebuilt per person and copied with ToArray for
                    // each credential, so all of a person's credentials carry the same profiles.
                    tempCAP.Clear();
                    
                    // Profile names use the Access_Level_<id> form created by AccessLevels.
                    p.AccessLevels.ForEach(x => { tempCAP.Add(new CredentialAccessProfile(){AccessProfile = $"Access_Level_{x}"}); });

                    foreach (var cred in p.Credentials)
                    {
                        Credential downloadCredential = new Credential()
                        {
                            Enabled = cred.CardActive
                        };

                        // DateTime.MinValue means no date, and then the ValidFrom and ValidTo
                        // Specified flags stay false so the field is not sent.
                        if (cred.ActivationDate != DateTime.MinValue)
                        {
                            downloadCredential.ValidFrom = cred.ActivationDate;
                            downloadCredential.ValidFromSpecified = true;
                        }
                        if (cred.ExpirationDate != DateTime.MinValue)
                        {
                            downloadCredential.ValidTo = cred.ExpirationDate;
                            downloadCredential.ValidToSpecified = true;
                        }

                        if (!string.IsNullOrEmpty(cred.PIN))
                        {
                            tempIDData.Add(new IdData() { Name = "PIN", Value = cred.PIN});
                        }
                        // A card number of 0 is treated as absent; Card carries the raw card data
                        // and is added whenever CardRaw is not empty.
                        if (cred.CardNumber != 0)
                        {
                            tempIDData.Add(new IdData() { Name = "CardNr", Value = cred.CardNumber.ToString() });
                        }
                        if (cred.CardRaw != string.Empty)
                        {
                            tempIDData.Add(new IdData() { Name = "Card", Value = cred.CardRaw });
                        }

                        // A facility code is sent only when it is non-zero and UseUniversal is
                        // off.
                        if (cred.FacilityCode != 0 && !UseUniversal)
                        {
                            tempIDData.Add(new IdData() { Name = "FacilityCode", Value = cred.FacilityCode.ToString() });
                        }
                        // ADA credentials get ExtendedAccessTime, and VIP credentials get
                        // AntiPassbackOverride = True.
                        if (cred.ADA != false)
                        {
                            tempAttributes.Add(new DalleMex.PACSAxisService.Attribute() { Name = "ExtendedAccessTime" });
                        }
                        if (cred.VIP != false)
                        {
                            tempAttributes.Add(new DalleMex.PACSAxisService.Attribute() { Name = "AntiPassbackOverride", Value = "True" });
                        }

                        // VIP is always sent, as "1" or "0", so every credential has at least one
                        // IdData entry.
                        var vip = new IdData() { Name = "VIP", Value = cred.VIP ? "1" : "0" };

                        tempIDData.Add(vip);

                        downloadCredential.IdData = tempIDData.ToArray();
                        downloadCredential.Attribute = tempAttributes.ToArray();

                        downloadCredential.token = cred.ID.ToString();
                        downloadCredential.Status = CredentialStatusEnum.Enabled;
                        // The description carries the owning person's ID.
                        downloadCredential.Description = p.ID.ToString();
                        downloadCredential.CredentialAccessProfile = tempCAP.ToArray();

                        try
                        {
                            // A second credential with the same ID makes Add throw; the error is
                            // logged and the first credential is kept.
                            downloadCredentialList.Add(downloadCredential.token, downloadCredential);
                        }
                        catch (Exception ex)
                        {
                            Logger.Error(ex);
                        }
                        // The scratch lists are cleared after ToArray so the next credential
                        // starts empty.
                        tempAttributes.Clear();
                        tempIDData.Clear();
                    }
                }                
                // Full download: the panel list is read in pages of 200, following the returned
                // continuation token until it is empty.
                if (isFullDownload)
                {
                    List<string> listOfTokensToRemove = new List<string>();

                    string gettoken = null;
                    do
                    {
                        Credential[] temp = null;
                        gettoken = _pacsAxisService.GetCredentialList(200, gettoken, out temp);

                        if (temp != null)
                        {
                            foreach (var rCred in temp)
                            {
                                Credential dlCred = null;
                                // A panel credential that matches the host copy by CredEquals is
                                // dropped from the upload; one that differs stays in the upload
                                // and is overwritten.
                                if (downloadCredentialList.TryGetValue(rCred.token, out dlCred))
                                {
                                    if (CredEquals(dlCred, rCred))
                                    {
                                        downloadCredentialList.Remove(dlCred.token);
                                    }
                                }
                                else
                                {
                                    // Panel tokens the host does not know are collected for
                                    // deletion.
                                    listOfTokensToRemove.Add(rCred.token);
                                }
                            }
                        }
                    }
                    while (!string.IsNullOrEmpty(gettoken));

                    if (listOfTokensToRemove.Count > 0)
                    {
                        var listRemoveIndex = 0;
                        var listRemoveUpload = 0;

                        do
                        {
                            // Deletes in chunks of 100; 250 tokens go as 100, 100 and 50.
                            listRemoveUpload = ((listRemoveIndex + 100) > listOfTokensToRemove.Count) ? (listOfTokensToRemove.Count - listRemoveIndex) : 100;
                            _pacsAxisService.RemoveCredential(listOfTokensToRemove.GetRange(listRemoveIndex, listRemoveUpload).ToArray());
                            listRemoveIndex += listRemoveUpload;
                        } while (listRemoveIndex < listOfTokensToRemove.Count);
                    }
                }

                if (downloadCredentialList.Count > 0)
                {
                    List<Credential> downloadSublist = downloadCredentialList.Values.ToList();

                    List<string> doneList = new List<string>();
                    var upload = 0;
                    var index = 0;

                    do
                    {
                        // Uploads 40 credentials per call; 95 credentials go as 40, 40 and 15.
                        upload = (((index + 40) > downloadSublist.Count) ? (downloadSublist.Count - index) : 40);

                        doneList.AddRange(_pacsAxisService.SetCredential(downloadSublist.GetRange(index, upload).ToArray()));

                        index += upload;
                    }
                    while (index < downloadSublist.Count);
                }
                // A partial update leaves EventCode empty on both paths, so only full downloads
                // raise a completion event.
                args.EventCode = isFullDownload ? "SE062" : string.Empty;
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                args.EventCode = isFullDownload ? "SE063" : string.Empty;               
            }
            args.EventTime = DateTime.Now;

            if (!string.IsNullOrEmpty(args.EventCode))
                RaiseEvent(args);

            GetCredentialStats();
        }

        /// <summary>
        /// Switches one door's reader mode. The door is found by the name "Door &lt;n&gt;" and its
        /// reader is the first access point with a description starting "R". The door is locked
        /// first, except for DIR_TO_READER and Unlocked. The mode's authentication profiles are
        /// then written to the reader's access point, and the mode's event is raised when it has
        /// one.
        /// </summary>
        protected void ChangeReaderMode(uint door, ReaderMode mode)
        {
            try
            {
                UEventArgs chgReaderArgs = new UEventArgs()
                {
                    ControllerID = ControllerID,
                    SubControllerID = 0,
                    IPAddress = Address,
                    Source = EventSource.Reader
                };

                string[] authProfiles = null;
                // For door 2 the lookup expects a door named exactly "Door 2"; without a match
                // nothing is changed or raised.
                Door tDoor = _doors.FirstOrDefault(z => z.Name.Equals($"Door {door}"));

                var readerAccessPointForThisDoor = tDoor == null ? null : _accessPoints.FirstOrDefault(ap => ap.Entity.Equals(tDoor.token) && ap.Description.StartsWith("R"));
                // A door with an "IO…" access point is treated as having exit input, so the REX
                // profile is added to each set below.
                var door_contact_for_this_door = tDoor == null ? false : _accessPoints.Any(ap => ap.Entity.Equals(tDoor.token) && ap.Description.StartsWith("IO"));

                if (readerAccessPointForThisDoor != null)
                {
                    UInt32 reader_number = UInt32.Parse(readerAccessPointForThisDoor.Description.TrimStart(new char[] { 'R' }));
                    chgReaderArgs.DeviceID = reader_number;
                    // Locking first means modes that only change authentication start from a
                    // locked door rather than keeping an earlier unlock.
                    switch (mode)
                    {
                        case ReaderMode.DIR_TO_READER:
                        case ReaderMode.Unlocked:
                            break;

                        default:
                            _onvifDoorControlService.LockDoor(tDoor.token, string.Empty, null);
                            break;
                    }
                    switch (mode)
                    {
                        case ReaderMode.CARD_RAW:
                            // CARD_RAW with exit input and UseUniversal off gives {CARD_ONLY,
                            // CARD_RAW_ONLY, REX} and raises RI005.
                            authProfiles = (door_contact_for_this_door) ? new string[] { (this.UseUniversal) ? AxisConstants.CARD_ONLY_NO_FACILITY.token : AxisConstants.CARD_ONLY.token
                                , AxisConstants.CARD_RAW_ONLY.token
                                , AxisConstants.REX.token } : new string[] { (this.UseUniversal) ? AxisConstants.CARD_ONLY_NO_FACILITY.token : AxisConstants.CARD_ONLY.token
                                , AxisConstants.CARD_RAW_ONLY.token };
                            chgReaderArgs.EventCode = "RI005";

                            break;

                        case ReaderMode.CARD_RAW_AND_PIN:
                            authProfiles = (door_contact_for_this_door) ? new string[] { (this.UseUniversal) ? AxisConstants.CARD_AND_PIN_NO_FACILITY.token : AxisConstants.CARD_AND_PIN.token
                                , AxisConstants.CARD_RAW_AND_PIN.token
                                , AxisConstants.REX.token } : new string[] { (this.UseUniversal) ? AxisConstants.CARD_AND_PIN_NO_FACILITY.token : AxisConstants.CARD_AND_PIN.token
                                , AxisConstants.CARD_RAW_AND_PIN.token };
                            chgReaderArgs.EventCode = "RI007";
                            break;

                        case ReaderMode.KEYPAD_ONLY:
                            authProfiles = (door_contact_for_this_door) ? new string[] { AxisConstants.PIN_ONLY.token
                                , AxisConstants.REX.token } : new string[] { AxisConstants.PIN_ONLY.token };
                            chgReaderArgs.EventCode = "RI006";
                            break;

                        // DOOR_PROPEXIT leaves only REX, or an empty profile list without exit
                        // input, and raises no event.
                        case ReaderMode.DOOR_PROPEXIT:
                            authProfiles = (door_contact_for_this_door) ? new string[] { AxisConstants.REX.token } : new string[0];
                            break;

                        case ReaderMode.FACILITY_CODE:
                            authProfiles = (door_contact_for_this_door) ? new string[] { AxisConstants.FACILITY_CODE.token
                                , AxisConstants.REX.token } : new string[] { AxisConstants.FACILITY_CODE.token };
                            chgReaderArgs.EventCode = "RI004";
                            break;

                        case ReaderMode.CARD_RAW_OR_PIN:
                            authProfiles = (door_contact_for_this_door) ? new string[] { AxisConstants.PIN_ONLY.token, AxisConstants.CARD_RAW_ONLY.token
                            , (this.UseUniversal) ? AxisConstants.CARD_ONLY_NO_FACILITY.token : AxisConstants.CARD_ONLY.token, AxisConstants.REX.token } : new string[] { AxisConstants.PIN_ONLY.token, AxisConstants.CARD_RAW_ONLY.token
                            , (this.UseUniversal) ? AxisConstants.CARD_ONLY_NO_FACILITY.token : AxisConstants.CARD_ONLY.token };
                            chgReaderArgs.EventCode = "RI008";

                            break;

                        // DIR_TO_READER grants one access through the door service; the reader's
                        // profiles stay unchanged and no event code is set.
                        case ReaderMode.DIR_TO_READER:
                            _onvifDoorControlService.AccessDoor(tDoor.token, false, null, null, null, null);
                            break;

                        // Unlocked unlocks the door without changing profiles and raises RI002.
                        case ReaderMode.Unlocked:
                            _onvifDoorControlService.UnlockDoor(tDoor.token, string.Empty, null);
                            chgReaderArgs.EventCode = "RI002";
                            break;

                        default: break;
                    }

                    // Profiles are written only for modes that set them; the whole access point
                    // object is sent back with the new list.
                    if (authProfiles != null)
                    {
                        readerAccessPointForThisDoor.AuthenticationProfile = authProfiles;
                        _pacsAxisService.SetAccessPoint(new AccessPoint[] { readerAccessPointForThisDoor });
                    }
                    chgReaderArgs.EventTime = DateTime.Now; 
                    if (!string.IsNullOrEmpty(chgReaderArgs.EventCode))
                        RaiseEvent(chgReaderArgs);
                }
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// Reads the panel's credential totals and raises CREDSTAT with the count in Data1, the
        /// disabled count in Data2, and both again in ExtraData.
        /// </summary>
        protected void GetCredentialStats()
        {
            try
            {
                 var result = _pacsAxisService.GetCredentialStatistics();

                UEventArgs args = new UEventArgs()
                {
                    ControllerID = ControllerID,
                    SubControllerID = 0,
                    EventCode = "CREDSTAT", //Send Credential Stats
                    EventTime = DateTime.Now,
                    Source = EventSource.Controller,
                    Data1 = result.NumberOfCredentials.ToString(),
                    Data2 = result.NumberOfDisabledCredentials.ToString()
                };

                args.ExtraData.Add("NumCredentials", result.NumberOfCredentials.ToString());
                args.ExtraData.Add("DisabledCredentials", result.NumberOfDisabledCredentials.ToString());
                RaiseEvent(args);
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// Brings the panel's authentication profiles in line with AxisConstants.ISPROFILES by
        /// token. Extra profiles are removed, and missing or differing ones are written. Nothing is
        /// sent when both lists are already equal.
        /// </summary>
        protected void CheckAuthProfiles()
        {
            AuthenticationProfile[] authList = null;
            List<AuthenticationProfile> authNeedsToChange = new List<AuthenticationProfile>();
            List<string> tokenNeedsRemove = new List<string>();
            _pacsAxisService.GetAuthenticationProfileList(null, null, out authList);
            // A null list is treated as empty, so every expected profile is then written.
            if (authList == null)
                authList = new AuthenticationProfile[0];

            foreach (var ap in authList)
            {
                if (!AxisConstants.ISPROFILES.Any(a => a.token == ap.token))
                    tokenNeedsRemove.Add(ap.token);
            }

            foreach (var ap in AxisConstants.ISPROFILES)
            {
                AuthenticationProfile onPanelAp = authList.FirstOrDefault(a => a.token == ap.token);
                // A profile absent from the panel, or one that differs by CheckAuthEqual, is
                // queued for SetAuthenticationProfile.
                if (onPanelAp == null ? true : !CheckAuthEqual(ap, onPanelAp))
                    authNeedsToChange.Add(ap);
            }
           
            if (tokenNeedsRemove.Count > 0)
                _pacsAxisService.RemoveAuthenticationProfile(tokenNeedsRemove.ToArray());

            if (authNeedsToChange.Count > 0)
                _pacsAxisService.SetAuthenticationProfile(authNeedsToChange.ToArray());
        }

        protected void DownloadTriggers(List<Trigger> triggers)
        {
        }

        protected void DownloadMacros(List<Procedure> macros, List<int> macrosToClear)
        { }

        #endregion Protected

        #region Private
        /// <summary>
        /// Decides whether a panel credential already matches the host copy and needs no upload. It
        /// checks enabled flag, token, valid-from and valid-to days, access profiles, IdData and
        /// attributes. Null arrays in either argument are replaced with empty arrays in place.
        /// </summary>
        protected bool CredEquals(Credential cred1, Credential cred2)
        {
            if (cred1.Enabled != cred2.Enabled)
                return false;

            if (cred1.token != cred2.token)
                return false;

            // A date is compared by its UTC calendar day only; if the Specified flags differ, the
            // credentials are unequal even when the dates match.
            if (cred1.ValidFromSpecified == cred2.ValidFromSpecified)
            {
                if (cred1.ValidFrom.ToUniversalTime().Date != cred2.ValidFrom.ToUniversalTime().Date)
                    return false;
            }
            else return false;

            if (cred1.ValidToSpecified == cred2.ValidToSpecified)
            {
                if (cred1.ValidTo.ToUniversalTime().Date != cred2.ValidTo.ToUniversalTime().Date)
                    return false;
            }
            else
                return false;

            if (cred1.CredentialAccessProfile == null)
                cred1.CredentialAccessProfile = new CredentialAccessProfile[0];
            if (cred2.CredentialAccessProfile == null)
                cred2.CredentialAccessProfile = new CredentialAccessProfile[0];

            if (cred1.CredentialAccessProfile.Length != cred2.CredentialAccessProfile.Length)
                return false;

            foreach (var cap in cred1.CredentialAccessProfile)
            {
                // Access profiles must match by name, Specified flags and exact UTC valid times,
                // in any order, with equal counts.
                if (!cred2.CredentialAccessProfile.Any(c => c.AccessProfile == cap.AccessProfile && c.ValidFromSpecified == cap.ValidFromSpecified &&
                    c.ValidToSpecified == cap.ValidToSpecified && c.ValidTo.ToUniversalTime() == cap.ValidTo.ToUniversalTime() && c.ValidFrom.ToUniversalTime() == cap.ValidFrom.ToUniversalTime()))
                    return false;
            }

            if (cred1.IdData == null)
                cred1.IdData = new IdData[0];
            if (cred2.IdData == null)
                cred2.IdData = new IdData[0];

            if (cred1.IdData.Length != cred2.IdData.Length)
                return false;

            // IdData and attributes are compared as unordered name/value sets, with equal counts
            // required.
            foreach (var data in cred1.IdData)
            {
                if (!cred2.IdData.Any(d => d.Name == data.Name && d.Value == data.Value))
                    return false;
            }

            if (cred1.Attribute == null)
                cred1.Attribute = new DalleMex.PACSAxisService.Attribute[0];
            if (cred2.Attribute == null)
                cred2.Attribute = new DalleMex.PACSAxisService.Attribute[0];

            if (cred1.Attribute.Length != cred2.Attribute.Length)
                return false;

            foreach (var credAttribute in cred1.Attribute)
            {
                if (!cred2.Attribute.Any(a => a.Name == credAttribute.Name && a.Value == credAttribute.Value))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Compares two authentication profiles by Name, token, Description, schedules and ID
        /// factors. Null Schedule and IdFactor arrays are replaced with empty arrays in place.
        /// </summary>
        protected bool CheckAuthEqual(AuthenticationProfile p1, AuthenticationProfile p2)
        {
            if ((p1 == null && p2 != null) || (p1 != null && p2 == null))
                return false;

            if (!string.Equals(p1.Name, p2.Name))
                return false;

            if (!string.Equals(p1.token, p2.token))
                return false;

            if (!string.Equals(p1.Description, p2.Description))
                return false;

            if (p1.Schedule == null)
                p1.Schedule = new string[0];
            if (p2.Schedule == null)
                p2.Schedule = new string[0];
            if (p1.IdFactor == null)
                p1.IdFactor = new IdFactor[0];
            if (p2.IdFactor == null)
                p2.IdFactor = new IdFactor[0];

            if (p1.Schedule.Length != p2.Schedule.Length)
                return false;

            if (p1.IdFactor.Length != p2.IdFactor.Length)
                return false;

            // Schedules are compared regardless of order.
            foreach (string s in p1.Schedule)
            {
                if (!p2.Schedule.Any(tempS => tempS == s))
                    return false;
            }

            // ID factors are compared position by position, so the same factors in another order
            // count as different.
            for (int i = 0; i < p1.IdFactor.Length; i++)
            {
                IdFactor if1 = p1.IdFactor[i];
                IdFactor if2 = p2.IdFactor[i];

                if (if1.IdDataName != if2.IdDataName || if1.IdMatchOperatorName != if2.IdMatchOperatorName || if1.OperatorValue != if2.OperatorValue)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Maps Wiegand and RS485HD to their display strings; any other type gives an empty string.
        /// </summary>
        protected static string GetReaderTypeString(ReaderInterfaceType type)
        {
            string ret = string.Empty;
            switch (type)
            {
                case ReaderInterfaceType.Wiegand:
                    ret = "Wiegand";
                    break;

                case ReaderInterfaceType.RS485HD:
                    ret = "RS-485HD";
                    break;
            }
            return ret;
        }

        /// <summary>
        /// Builds one weekly VEVENT for a time interval. The summary is interval_&lt;ID&gt;, start
        /// and end use a fixed 1970-01-01 date with the interval's hour and minute, and the rule
        /// repeats on the chosen weekdays. An interval with no weekday gives an empty string.
        /// </summary>
        protected string BuildICalendar(TimeInterval interval)
        {
            StringBuilder sb = new StringBuilder();

            DateTime date = DateTime.Now;
            bool valid = false;
            if (interval.Monday || interval.Tuesday || interval.Wedensday || interval.Thursday || interval.Friday || interval.Saturday || interval.Sunday)
                valid = true;

            // Today's date only carries the hour and minute; the format below replaces it with the
            // literal 19700101. StartTime 830 becomes DTSTART:19700101T083059.
            DateTime startTime = new DateTime(date.Year, date.Month, date.Day, interval.StartTime / 100, interval.StartTime % 100, 59);
            DateTime endTime = new DateTime(date.Year, date.Month, date.Day, interval.StopTime / 100, interval.StopTime % 100, 59);

            string bydayBuilder = string.Empty;
            sb.Append("BEGIN:VEVENT\n");
            sb.Append($"SUMMARY:interval_{interval.IntervalID}\n");
            sb.Append("DTSTART:" + startTime.ToString("19700101THHmmss") + "\n");
            sb.Append("DTEND:" + endTime.ToString("19700101THHmmss") + "\n");
            // Days are added in Monday-to-Sunday order and joined by commas, so Monday and
            // Wednesday give BYDAY=MO,WE.
            sb.Append("RRULE:FREQ=WEEKLY;BYDAY=");
            if (interval.Monday)
                bydayBuilder = "MO";
            if (interval.Tuesday)
                bydayBuilder += (bydayBuilder.Equals(string.Empty)) ? "TU" : ",TU";
            if (interval.Wedensday)
                bydayBuilder += (bydayBuilder.Equals(string.Empty)) ? "WE" : ",WE";
            if (interval.Thursday)
                bydayBuilder += (bydayBuilder.Equals(string.Empty)) ? "TH" : ",TH";
            if (interval.Friday)
                bydayBuilder += (bydayBuilder.Equals(string.Empty)) ? "FR" : ",FR";
            if (interval.Saturday)
                bydayBuilder += (bydayBuilder.Equals(string.Empty)) ? "SA" : ",SA";
            if (interval.Sunday)
                bydayBuilder += (bydayBuilder.Equals(string.Empty)) ? "SU" : ",SU";
            sb.Append(bydayBuilder);
            sb.Append("\n");
            sb.Append("END:VEVENT\n");

            return valid ? sb.ToString() : string.Empty;
        }

        /// <summary>
        /// Produces the same VEVENT header as BuildICalendar but with an empty RDATE line and no
        /// weekly rule; with no weekday set it returns an empty string.
        /// </summary>
        protected string BuildICalendarAdditiveHoliday(TimeInterval interval)
        {
            StringBuilder sb = new StringBuilder();

            DateTime date = DateTime.Now;
            bool valid = false;
            if (interval.Monday || interval.Tuesday || interval.Wedensday || interval.Thursday || interval.Friday || interval.Saturday || interval.Sunday)
                valid = true;

            DateTime startTime = new DateTime(date.Year, date.Month, date.Day, interval.StartTime / 100, interval.StartTime % 100, 59);
            DateTime endTime = new DateTime(date.Year, date.Month, date.Day, interval.StopTime / 100, interval.StopTime % 100, 59);

            sb.Append("BEGIN:VEVENT\n");
            sb.Append($"SUMMARY:interval_{interval.IntervalID}\n");
            sb.Append("DTSTART:" + startTime.ToString("19700101THHmmss") + "\n");
            sb.Append("DTEND:" + endTime.ToString("19700101THHmmss") + "\n");
            sb.Append("RDATE:\n");
            sb.Append("END:VEVENT\n");
            return valid ? sb.ToString() : string.Empty;
        }

        /// <summary>
        /// One VEVENT spanning the whole holiday: from the start day at 00:00:01 to the day
        /// NumberOfDays later at 23:59:59. NumberOfDays = 2 therefore covers three calendar days.
        /// </summary>
        protected string BuildICalendarEvent(SubtractiveHoliday holiday)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("BEGIN:VEVENT\n");
            sb.Append("DTSTART:" + holiday.StartDate.ToString("yyyyMMddT000001") + "\n");
            sb.Append("DTEND:" + holiday.StartDate.AddDays(holiday.NumberOfDays).ToString("yyyyMMddT235959") + "\n");
            sb.Append("END:VEVENT\n");

            return sb.ToString();
        }


        internal ICalendarEvent ParseICalendarEvent(string s)
        {
            return new ICalendarEvent();
        }
        /// <summary>
        /// Orders fetched events by UtcTime ascending; equal times compare as 0.
        /// </summary>
        private int SortEventByDateTime(DalleMex.EventLoggerService.FetchedEvent x, DalleMex.EventLoggerService.FetchedEvent y)
        {
            if (x.UtcTime == y.UtcTime)
                return 0;
            else if (x.UtcTime > y.UtcTime)
                return 1;
            return -1;
        }
        /// <summary>
        /// Timer callback that reads panel log entries from one second after LastRetrievedEvent up
        /// to now in pages of MAX_EVENTS. Each entry becomes a UEventArgs where its topic is known.
        /// The marker advances to the newest event time, and the next run is scheduled while the
        /// controller stays Connected.
        /// </summary>
        protected void FetchEvents(object o) 
        {
            bool isMore = false;
            // RowID starts at 0 each run and then carries the last rowid so the next page
            // continues after it.
            Int64 rowId = 0;
            string cmd = $"{(UseSsl ? "https" : "http")}://{Address}:{Port}/vapix/eventlogger";
            DateTime latestTime = DateTime.MinValue;

            try
            {
                DateTime stopTime = DateTime.MinValue;
                do
                {
                    // The stop time is taken again for each page, so pages fetched later also
                    // cover events logged while paging.
                    stopTime = DateTime.UtcNow;
                    JObject parms = new JObject()
                                            {
                                                {"FetchEvents",
                                                    new JObject()
                                                    {
                                                        { "Start", string.Format("{0:yyyy-MM-ddTHH:mm:ssZ}", LastRetrievedEvent.AddSeconds(1))
                                                        },
                                                        { "Stop", string.Format("{0:yyyy-MM-ddTHH:mm:ssZ}", stopTime)
                                                        },
                                                        { "Limit", MAX_EVENTS },
                                                        { "RowID", rowId}
                                                    }
                                                }
                                            };

                    var response = ChilkatHttpPostJson($"FetchEvents()", cmd ,parms.ToString(),10,10);

                    // An empty or unparsable reply throws here; the outer catch logs it, and the
                    // marker is not advanced by this run.
                    JObject jobj = JObject.Parse(response);

                    JArray events = (JArray)jobj["Event"];
                    isMore = (bool)jobj["More"];
                    if (events.Count != 0)
                    {
                        // Both rowid and the latest time come from the last entry of the page; the
                        // newest time is kept across pages for updating LastRetrievedEvent.
                        rowId = (Int64)events.Last["rowid"];

                        DateTime eventTime = (DateTime)events.Last["UtcTime"];
                        if (latestTime < eventTime)
                            latestTime = eventTime;

                        // Each entry has its own try, so one malformed entry is logged as JSON and
                        // the rest of the page is still processed.
                        foreach (JObject jsonEvent in events)
                        {
                            try
                            {
                                JArray keyValues = (JArray)jsonEvent["KeyValues"];
                                // Keys starting with "topic" are sorted by key and their values
                                // joined with "/"; topic0=Door, topic1=State, topic2=DoorMode
                                // gives "Door/State/DoorMode".
                                var topiclist = keyValues.Where(x => ((JObject)x)["Key"].ToString().StartsWith("topic")).OrderBy(z => z["Key"]).ToList();
                                string eventTopic = string.Join("/", topiclist.Select(x => x["Value"].ToString()));

                                if (Logger.IsDebugEnabled)
                                {
                                    var formatted_json = JsonConvert.SerializeObject(JsonConvert.DeserializeObject(jsonEvent.ToString()));
                                    Logger.Debug($"Controller {ControllerID} - EventTopic [{eventTopic}] - Received Event : {formatted_json} \r\n");
                                }

                                // These entries are null when the key is absent. Cases that read
                                // them without a null check throw for such events and fall to the
                                // per-entry catch.
                                var credToken = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("CredentialToken"));
                                var accessPointToken = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("AccessPointToken"));
                                var doorToken = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("DoorToken"));
                                var doorState = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("State"));
                                var reason = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("Reason"));

                                // Event times are shown in panel local time and need
                                // PanelTimeZone, which the heartbeat sets before polling starts.
                                var convertedTime = TimeZoneInfo.ConvertTimeFromUtc((DateTime)jsonEvent["UtcTime"], PanelTimeZone);

                                uint doorNumber = 0;
                                uint ioNumber = 0;
                                uint readerNumber = 0;

                                // With a door token, the door contact, exit IO and reader numbers
                                // are derived from the cached IO assignments and access points of
                                // that door, the same way GetPanelConfiguration derives them.
                                if (doorToken != null)
                                {
                                    string currentDoorToken = doorToken["Value"].ToString();
                                    var ioAssignmet = _ioAssign.FirstOrDefault(x => x.IoUser != null
                                                                                && x.IoUser.Any(z => z.token.Equals(currentDoorToken, StringComparison.InvariantCultureIgnoreCase))
                                                                                && x.IoUser.Any(z => z.Usage.Equals("DoorOpenMonitor", StringComparison.InvariantCultureIgnoreCase)));
                                    if (ioAssignmet != null)
                                    {
                                        switch (PanelType)
                                        {
                                            case UnityPanelType.AXIS_A1SL1:
                                                // "IO5" becomes 5 after removing "IO", which maps to
                                                // 5 − 4 = 1; "IO12" maps to 12 − 8 = 4.
                                                doorNumber = UInt32.Parse(ioAssignmet.IoName.Replace("IO", ""));
                                                doorNumber = (doorNumber <= 6) ? (doorNumber - 4) : (doorNumber - 8);
                                                break;

                                            case UnityPanelType.AXIS_A1SK1:
                                                doorNumber = 1;
                                                break;
                                        }
                                    }
                                    var accessPoint = _accessPoints.FirstOrDefault(z => z.Entity.Equals(currentDoorToken, StringComparison.InvariantCultureIgnoreCase) && z.Description.StartsWith("IO"));
                                    if (accessPoint != null)
                                    {
                                        switch (PanelType)
                                        {
                                            case UnityPanelType.AXIS_A1SL1:
                                                ioNumber = UInt32.Parse(accessPoint.Description.Substring(2));
                                                ioNumber = (ioNumber <= 6) ? (ioNumber - 4) : (ioNumber - 8);
                                                break;

                                            case UnityPanelType.AXIS_A1SK1:
                                                ioNumber = 2; // AXIS A1SK1 DOR TAM AXIS DOES NOT HAVE ANY INPUTS ON A1SK1 PANEL ONLY PORT 1 Output
                                                break;
                                        }
                                    }

                                    var accPoint = _accessPoints.FirstOrDefault(z => z.Entity.Equals(currentDoorToken, StringComparison.InvariantCultureIgnoreCase) && z.Description.StartsWith("R"));
                                    if (accPoint != null)
                                    {
                                        // "R2" gives reader 2.
                                        readerNumber = UInt32.Parse(accPoint.Description.Substring(1));
                                    }
                                }

                                string acptoken = null;
                                if (accessPointToken != null)
                                {
                                    //Find IO device number OR Reader Number
                                    acptoken = accessPointToken["Value"].ToString();
                                    if (!string.IsNullOrEmpty(acptoken))
                                    {
                                        // An explicit access point token overrides the door-based
                                        // numbers: a token containing "Reader" sets the reader
                                        // number, and any other token sets the IO number. An
                                        // unknown token leaves accPoint null and the entry falls
                                        // to the catch.
                                        var accPoint = _accessPoints.FirstOrDefault(z => z.token.Equals(acptoken, StringComparison.InvariantCultureIgnoreCase));
                                        if (accPoint.token.IndexOf("Reader", StringComparison.InvariantCultureIgnoreCase) != -1)
                                        {
                                            readerNumber = UInt32.Parse(accPoint.Description.Substring(1));
                                        }
                                        else
                                        {
                                            switch (PanelType)
                                            {
                                                case UnityPanelType.AXIS_A1SL1:
                                                    ioNumber = UInt32.Parse(accPoint.Description.Substring(2));
                                                    ioNumber = (ioNumber <= 6) ? (ioNumber - 4) : (ioNumber - 8);
                                                    break;

                                                case UnityPanelType.AXIS_A1SK1:
                                                    ioNumber = 2; // AXIS A1SK1 DOR TAM AXIS DOES NOT HAVE ANY INPUTS ON A1SK1 PANEL ONLY PORT 1 Output
                                                    break;
                                            }
                                        }
                                    }
                                }

                                // EventCode starts empty; topics that set none are not raised.
                                UEventArgs args = new UEventArgs()
                                {
                                    ControllerID = ControllerID,
                                    SubControllerID = 0,
                                    EventTime = convertedTime
                                };

                                switch (eventTopic)
                                {
                                    case "Device/Casing/Open":
                                        args.Source = EventSource.Controller;
                                        // An Open value of 0 gives PO010 and any other value gives
                                        // PO011.
                                        args.EventCode = (int)keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("Open"))["Value"] == 0 ? "PO010" : "PO011"; 
                                        break;

                                    // Reads on a location named R… are stored per IdPoint token,
                                    // replacing the previous read, so that the following access
                                    // events can report the card number.
                                    case "IdPoint/Request/IdData":
                                        Boolean entityIsReader = false;
                                        
                                        var jlocation = keyValues.FirstOrDefault(z => z["Key"].ToString().Equals("Name"));
                                        var jresource = keyValues.FirstOrDefault(z => z["Key"].ToString().Equals("IdPointToken"));
                                        if (jresource != null && jlocation != null)
                                        {
                                            var location = jlocation["Value"].ToString();
                                            var idPointResource = jresource["Value"].ToString();
                                            if (location.StartsWith("R"))
                                                entityIsReader = true;
                                            if (entityIsReader)
                                            {
                                                if (LastCredentialPresent.ContainsKey(idPointResource))
                                                {
                                                    LastCredentialPresent[idPointResource] = keyValues;
                                                }
                                                else
                                                {
                                                    LastCredentialPresent.Add(idPointResource, keyValues);
                                                }
                                            }
                                        }
                                        break;

                                    // NotTaken raises RO022 with the card number from the cached
                                    // read on this access point's first IdPoint; without a cached
                                    // read, Data2 is empty.
                                    case "AccessControl/AccessNotTaken/Credential":
                                        string apToken1 = keyValues.FirstOrDefault(z => z["Key"].ToString().Equals("AccessPointToken"))["Value"].ToString();
                                        var on1AccessPoint = _accessPoints.FirstOrDefault(z=> z.token == apToken1);
                                        // Only the first IdPoint device of the access point is
                                        // used to find the cached read.
                                        var on1resource = on1AccessPoint == null ? null : on1AccessPoint.IdPointDevice[0].IdPoint;
                                        var on1data = (string.IsNullOrEmpty(on1resource) || !LastCredentialPresent.ContainsKey(on1resource)) ? null : LastCredentialPresent[on1resource];
                                        var on1cardnumber = on1data == null ? null : on1data.FirstOrDefault(z => z["Key"].ToString().Equals("CardNr"));                                   

                                        args.Source = EventSource.Reader;
                                        args.EventCode = "RO022";
                                        args.DeviceID = readerNumber;
                                        args.Data2 = on1cardnumber == null ? string.Empty : on1cardnumber["Value"].ToString();
                                        args.CredentialID = credToken["Value"].ToString();
                                        break;

                                    case "AccessControl/AccessTaken/Credential":
                                        string apToken = keyValues.FirstOrDefault(z => z["Key"].ToString().Equals("AccessPointToken"))["Value"].ToString();
                                        var apoint = _accessPoints.FirstOrDefault(z => z.token==apToken);
                                        
                                        var resource = apoint == null ? null : apoint.IdPointDevice[0].IdPoint;
                                        
                                        var data = (string.IsNullOrEmpty(resource) || !LastCredentialPresent.ContainsKey(resource)) ? null : LastCredentialPresent[resource];
                                        var cardnumber = data == null ? null : data.FirstOrDefault(z => z["Key"].ToString().Equals("CardNr"));
                                        args.Source = EventSource.Reader;
                                        args.EventCode = "RO024";
                                        args.DeviceID = readerNumber;
                                        args.Data2 = cardnumber == null ? string.Empty : cardnumber["Value"].ToString();
                                        args.CredentialID = credToken["Value"].ToString();
                                        break;

                                    // Granted only sets the source and no code, so it is never
                                    // raised; the following Taken or NotTaken entry is what gets
                                    // reported.
                                    case "AccessControl/AccessGranted/Credential":
                                        args.Source = EventSource.Reader;
                                        break;

                                    case "AccessControl/Denied/Credential":
                                        string apoToken = keyValues.FirstOrDefault(z => z["Key"].ToString().Equals("AccessPointToken"))["Value"].ToString();
                                        var apoinEntity = _accessPoints.FirstOrDefault(z => z.token==apoToken);
                                        var resourceEntity = apoinEntity == null ? null : apoinEntity.IdPointDevice[0].IdPoint;
                                        var dataEntity = (string.IsNullOrEmpty(resourceEntity) || !LastCredentialPresent.ContainsKey(resourceEntity)) ? null : LastCredentialPresent[resourceEntity];
                                        var cardnumberEntity = dataEntity == null ? null : dataEntity.FirstOrDefault(z => z["Key"].ToString().Equals("CardNr"));
                                        args.Source = EventSource.Reader;
                                        args.DeviceID = readerNumber;
                                        args.Data2 = cardnumberEntity == null ? string.Empty : cardnumberEntity["Value"].ToString();
                                        args.CredentialID = credToken["Value"].ToString();

                                        // Reasons map to RO003, RO005, RO026, RO028, RO030 and
                                        // RO013; any other reason leaves no code and nothing is
                                        // raised.
                                        switch (reason["Value"].ToString())
                                        {
                                            case "Unauthorized": args.EventCode = "RO003"; break;
                                            case "NotPermittedAtThisTime": args.EventCode = "RO005"; break;
                                            case "CredentialNotEnabled": args.EventCode = "RO026"; break;
                                            case "CredentialNotActive": args.EventCode = "RO028"; break;
                                            case "CredentialExpired": args.EventCode = "RO030"; break;
                                            case "AntiPassbackViolation": args.EventCode = "RO013"; break;
                                        }
                                        break;
                                    
                                    case "AccessControl/Denied/Authentication/InvalidPIN":


                                        // Without a credential token nothing is raised for an
                                        // invalid PIN; otherwise RO040 is raised with the cached
                                        // card number.
                                        if (credToken == null)
                                            break;
                                        string tApToken = keyValues.FirstOrDefault(z => z["Key"].ToString().Equals("AccessPointToken"))["Value"].ToString();
                                        var apointEntity = _accessPoints.FirstOrDefault(z => z.token == tApToken);
                                        var tresourceEntity = apointEntity == null ? null : apointEntity.IdPointDevice[0].IdPoint;
                                        var tdataEntity = (string.IsNullOrEmpty(tresourceEntity) || !LastCredentialPresent.ContainsKey(tresourceEntity)) ? null : LastCredentialPresent[tresourceEntity];
                                        var tcardnumberEntity = tdataEntity == null ? null : tdataEntity.FirstOrDefault(z => z["Key"].ToString().Equals("CardNr"));
                                        args.Source = EventSource.Reader;
                                        args.EventCode = "RO040";
                                        args.DeviceID = readerNumber;
                                        args.Data2 = tcardnumberEntity == null ? string.Empty : tcardnumberEntity["Value"].ToString();
                                        args.CredentialID = credToken["Value"].ToString();
                                        break;

                                    // A card number from the read gives RO009 with that number in
                                    // Data2; otherwise RO017 is raised with the bit count, for
                                    // example "26 Bits".
                                    case "AccessControl/Denied/CredentialNotFound":
                                        JToken credentialNumber = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("CardNr"));
                                        JToken cardData = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("Card"));
                                        args.DeviceID = readerNumber; 
                                        args.Source = EventSource.Reader;

                                        var deniedCardNumber = string.Empty;
                                        if (cardData != null && !string.IsNullOrEmpty(cardData["Value"].ToString()))
                                        {
                                            ulong tempHexCardNumber = Convert.ToUInt64(cardData["Value"].ToString(), 16);
                                            deniedCardNumber = tempHexCardNumber.ToString();

                                        }

                                        if (!string.IsNullOrEmpty(credentialNumber["Value"].ToString()))
                                        {
                                            args.EventCode = "RO009";
                                            args.Data2 = credentialNumber["Value"].ToString();
                                        }
                                        else
                                        {
                                            JToken bitLength = keyValues.FirstOrDefault(x => x["Key"].ToString().Equals("BitCount"));
                                            args.EventCode = "RO017";
                                            if (!string.IsNullOrEmpty(bitLength["Value"].ToString()))
                                            {
                                                args.Data2 = $"{bitLength["Value"].ToString()} Bits";
                                            }
                                        }
                                        break;

                                    case "AccessControl/Denied/Anonymous":
                                        
                                        args.Source = EventSource.Reader;
                                        args.EventCode = "RO017";
                                        args.DeviceID = readerNumber;
                                        break;

                                    // Open gives IO012 and every other state IO011, on the door
                                    // contact number found above.
                                    case "Door/State/DoorPhysicalState":
                                        args.Source = EventSource.AUX_IO;
                                        args.DeviceID = doorNumber;
                                        if (doorState["Value"].ToString().Equals("Open"))
                                        {
                                            args.EventCode = "IO012";
                                        }
                                        else
                                        {
                                            args.EventCode = "IO011";
                                        }
                                        break;

                                    // DoorForcedOpen gives IO009 and DoorOpenTooLong IO008,
                                    // compared without case; other alarm values raise nothing.
                                    case "Door/State/DoorAlarm":
                                        args.Source = EventSource.AUX_IO;
                                        args.DeviceID = doorNumber;
                                        if (doorState["Value"].ToString().Equals("DoorForcedOpen", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            args.EventCode = "IO009";
                                        }
                                        if (doorState["Value"].ToString().Equals("DoorOpenTooLong", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            args.EventCode = "IO008";
                                        }
                                        break;

                                    case "AccessControl/AccessTaken/Anonymous": // This means the reader needed a card but rex was pressed.
                                        args.Source = EventSource.AUX_IO;
                                        args.EventCode = "IO013";
                                        args.DeviceID = ioNumber;
                                        break;

                                    case "AccessControl/AccessNotTaken/Anonymous": // This means the reader needed a card but rex was pressed.
                                        args.Source = EventSource.AUX_IO;
                                        args.EventCode = "IO014";
                                        args.DeviceID = ioNumber;
                                        break;

                                    
                                    // Door mode changes are reported on the door's relay: "relay3"
                                    // gives 3 on AXIS_A1SL1, always 1 on AXIS_A1SK1. A door
                                    // without a relay assignment raises nothing.
                                    case "Door/State/DoorMode":
                                        string relaytoken = doorToken["Value"].ToString();
                                        IoAssignment relaynumber = _ioAssign.FirstOrDefault(x => x.IoName.StartsWith("relay")
                                                                                                 && x.IoUser != null
                                                                                                 && x.IoUser.Any(z => z.token.Equals(relaytoken, StringComparison.InvariantCultureIgnoreCase)));
                                        if (relaynumber != null)
                                        {
                                            uint doorrelaynumber = 0;
                                            switch (this.PanelType)
                                            {
                                                case UnityPanelType.AXIS_A1SL1:
                                                    doorrelaynumber = UInt32.Parse(relaynumber.IoName.Replace("relay",""));
                                                    break;
                                                case UnityPanelType.AXIS_A1SK1:
                                                    doorrelaynumber = 1;
                                                    break;
                                            }

                                            args.DeviceID = doorrelaynumber;
                                            args.Source = EventSource.OUTPUT;

                                            switch (doorState["Value"].ToString())
                                            {
                                                case "Locked": args.EventCode = "OO003"; break;
                                                case "Unlocked": args.EventCode = "OO004"; break;
                                                case "Accessed": args.EventCode = "OO006"; break;
                                                // Blocked is reported as a reader event RI010
                                                // instead of an output event, on the relay number.
                                                case "Blocked": args.Source = EventSource.Reader; args.EventCode = "RI010"; break;
                                                case "LockedDown": args.EventCode = "OO007"; break;
                                                case "LockedOpen": args.EventCode = "OO008"; break;
                                                case "DoubleLocked": args.EventCode = "OO009"; break;
                                            }
                                        }
                                        break;
                                }

                                if (!string.IsNullOrEmpty(args.EventCode))
                                    RaiseEvent(args);
                            }
                            catch (Exception ex)
                            {
                                var formatted_json = JsonConvert.SerializeObject(JsonConvert.DeserializeObject(jsonEvent.ToString()));
                                Logger.Error(ex);
                                Logger.Warn($"Controller {ControllerID} : Could Not Process Event. - {formatted_json}");
                            }
                        }
                    }
                    // Raised after every page once any event has been seen, carrying the newest
                    // event time so far.
                    if (latestTime != DateTime.MinValue)
                    {
                        UEventArgs updateRPX = new UEventArgs()
                        {
                            ControllerID = ControllerID,
                            EventCode = "UpdateLockLastEventTime",
                            EventTime = latestTime,
                        };
                        RaiseEvent(updateRPX);
                    }
                }
                while (isMore);
                // The marker moves forward only; a run that found no events leaves it unchanged.
                if (LastRetrievedEvent < latestTime)
                {
                    if (latestTime == DateTime.MinValue)
                    {
                        Logger.Warn($"WARNING : LastEventMessageTime is Min Value!");
                    }
                    else
                        LastRetrievedEvent = latestTime;
                }
            }
            catch (Exception e)
            {
                Logger.Error(e, $"FetchEvents() - Controller {ControllerID}");
            } 
            finally
            {
                // Rearmed in finally so errors do not stop polling; once offline the timer stays
                // stopped until the heartbeat restarts it.
                if (Connected)
                    RetrieveEventTimer.Change(EVENT_POLL_INTERVAL, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Maps a reader mode to the authentication profile tokens for its access point, adding REX
        /// when containsREX is true. Card profiles follow UseUniversal in the same way as in
        /// ChangeReaderMode. Modes not listed return null.
        /// </summary>
        protected string[] GetReaderAuthProfile(ReaderMode mode, bool containsREX)
        {
            string[] ret = null;
            switch (mode)
            {

                // A disabled reader keeps only exit input, or an empty list when the door has
                // none.
                case ReaderMode.Disabled:
                    ret = (containsREX) ? new string[] { AxisConstants.REX.token } : new string[0];
                    break;

                case ReaderMode.CARD_RAW://Card Only
                    if (containsREX)
                    {
                        ret = (this.UseUniversal) ? new string[] { AxisConstants.CARD_ONLY_NO_FACILITY.token
                            , AxisConstants.CARD_RAW_ONLY.token
                            , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_ONLY.token
                            , AxisConstants.CARD_RAW_ONLY.token
                            , AxisConstants.REX.token };
                    }
                    else
                    {
                        ret = (this.UseUniversal) ? new string[] { AxisConstants.CARD_ONLY_NO_FACILITY.token
                            , AxisConstants.CARD_RAW_ONLY.token } : new string[] { AxisConstants.CARD_ONLY.token
                            , AxisConstants.CARD_RAW_ONLY.token };
                    }
                    break;

                case ReaderMode.Card:
                    ret = (containsREX) ? new string[] { AxisConstants.CARD_RAW_ONLY.token
                        , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token };
                    break;

                // PIN maps to the raw-card-and-PIN profile, with REX added when requested.
                case ReaderMode.PIN: 
                    ret = (containsREX) ? new string[] { AxisConstants.CARD_RAW_AND_PIN.token
                        , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_AND_PIN.token };
                    break;
                                         

                case ReaderMode.CARD_RAW_AND_PIN:
                    if (containsREX)
                    {
                        ret = (this.UseUniversal) ? new string[] { AxisConstants.CARD_AND_PIN_NO_FACILITY.token
                            , AxisConstants.CARD_RAW_AND_PIN.token
                            , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_AND_PIN.token
                            , AxisConstants.CARD_RAW_AND_PIN.token
                            , AxisConstants.REX.token };
                    }
                    else
                    {
                        ret = (this.UseUniversal) ? new string[] { AxisConstants.CARD_AND_PIN_NO_FACILITY.token
                            , AxisConstants.CARD_RAW_AND_PIN.token } : new string[] { AxisConstants.CARD_AND_PIN.token
                            , AxisConstants.CARD_RAW_AND_PIN.token };
                    }
                    break;

                case ReaderMode.KEYPAD_ONLY:
                    ret = (containsREX) ? new string[] { AxisConstants.PIN_ONLY.token
                        , AxisConstants.REX.token } : new string[] { AxisConstants.PIN_ONLY.token };
                    break;

                // KEYPAD_ONLY_OR_VIP accepts a raw card or a PIN.
                case ReaderMode.KEYPAD_ONLY_OR_VIP:
                    ret = (containsREX) ? new string[] { AxisConstants.CARD_RAW_ONLY.token
                        , AxisConstants.PIN_ONLY.token
                        , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token
                        , AxisConstants.PIN_ONLY.token };
                    break;

                case ReaderMode.CARD_RAW_OR_PIN:
                    if (containsREX)
                    {
                        ret = (this.UseUniversal) ? new string[] { AxisConstants.PIN_ONLY.token
                            , AxisConstants.CARD_ONLY_NO_FACILITY.token
                            , AxisConstants.CARD_RAW_ONLY.token
                            , AxisConstants.REX.token } : new string[] { AxisConstants.PIN_ONLY.token
                            , AxisConstants.CARD_ONLY.token
                            , AxisConstants.CARD_RAW_ONLY.token
                            , AxisConstants.REX.token };
                    }
                    else
                    {
                        ret = (this.UseUniversal) ? new string[] { AxisConstants.CARD_RAW_ONLY.token
                            , AxisConstants.PIN_ONLY.token
                            , AxisConstants.CARD_ONLY_NO_FACILITY.token } : new string[] { AxisConstants.CARD_RAW_ONLY.token
                            , AxisConstants.PIN_ONLY.token
                            , AxisConstants.CARD_ONLY.token };
                    }
                    break;

                // The VIP modes use the *_VIP profile variants for both the card and raw card
                // forms.
                case ReaderMode.CARD_WITH_VIP_OVERRIDE:
                    ret = (containsREX) ? new string[] { AxisConstants.CARD_ONLY_VIP.token
                        , AxisConstants.CARD_RAW_AND_VIP.token
                        , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_ONLY_VIP.token
                        , AxisConstants.CARD_RAW_AND_VIP.token };
                    break;

                case ReaderMode.CARD_WITH_VIP_OVERRIDE_AND_PIN:
                    ret = (containsREX) ? new string[] { AxisConstants.CARD_AND_PIN_AND_VIP.token
                        , AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token
                        , AxisConstants.REX.token } : new string[] { AxisConstants.CARD_AND_PIN_AND_VIP.token
                        , AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token};
                    break;

                case ReaderMode.FACILITY_CODE:
                    ret = (containsREX) ? new string[] { AxisConstants.FACILITY_CODE.token, AxisConstants.REX.token } : new string[] { AxisConstants.FACILITY_CODE.token };
                    break;
            }
            // Null, not an empty array, for any mode without a case, so callers can tell an
            // unknown mode from an intentionally empty list.
            return ret;
        }

        #endregion Private

        #endregion Private Methods
    }
}
