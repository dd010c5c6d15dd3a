/*
 * Hosts a set of access-control panels through one SpCoreControllerStateMgr and routes work to
 * them. Start creates that manager on HostAddress:ListenPort with ServerCertificate and arms two
 * one-shot timers. AddController maps a panel type to a device model and controller class,
 * registers the device with the manager, and stores the controller in _controllers by its ID. Most
 * public operations check that ID, build a UCommand stamped with the controller's address and hand
 * it to QueueCommand; CommandWatcher later moves each command to its controller's own queue and
 * starts processing. ControllerMacList is filled during AddController and read when the manager
 * reports a rejected unknown controller, to decide whether an STFU is suppressed. Start must run
 * before AddController, the queue and timer work, and Stop.
 */
using System;
using UCommon;
using UCommon.Base;
using UCommon.Services;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using UCommon.AccessControl;
using UCommon.Enum;
using System.Linq;
using System.Data;
using UCommon.Db;
using UCommon.Interfaces;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using Z9.Protobuf;
using System.Net;
using System.Net.NetworkInformation;
using Z9.Spcore.Proto;

namespace DalleMex.Z9SDK
{
    /// <summary>
    /// Acts as the access manager and as the observer passed to SpCoreControllerStateMgr, so it
    /// receives that manager's callbacks through the explicit ISpCoreControllerMgrObserver method
    /// below.
    /// </summary>
    public class AzureManager : UBaseManager, IAccessManager, ISpCoreControllerMgrObserver
    {
        /// <summary>
        /// Created eagerly at type load. Start binds both timer callbacks to whatever object
        /// Instance holds at that moment, not to the object Start is called on.
        /// </summary>
        public static AzureManager Instance { get; set; } = new AzureManager();
        private SpCoreControllerStateMgr Z9Manager;
        private const string CertificateFileName = "azure.pfx";
        /// <summary>
        /// Callback and one-shot timer for the controller-time poll. They are created in Start and
        /// re-armed at the end of each ControllerTimeWatcher run.
        /// </summary>
        protected TimerCallback _getControllerTimeCallback;
        protected Timer _getControllerTimeTimer;
        /// <summary>
        /// Held statically and shared by every AzureManager; it starts as an empty string until
        /// something in the assembly sets it.
        /// </summary>
        internal static string CertificatePassword { get; set; } = string.Empty;
        /// <summary>
        /// Passed into SpCoreControllerStateMgrConfig in Start, so it has to be assigned before
        /// Start runs.
        /// </summary>
        public X509Certificate2 ServerCertificate { get; set; }
        /// <summary>
        /// Passed as the first argument to every controller object that AddController creates.
        /// </summary>
        public int DriverID { get; internal set; }

        /// <summary>
        /// Decides what OnUnknownControllerRejected does for a controller whose MAC is not in
        /// ControllerMacList: while true, the STFU is suppressed.
        /// </summary>
        public bool IsCloud { get; set; } = true;

        /// <summary>
        /// HostAddress and ListenPort name the interface and port the SpCore manager listens on.
        /// Both are read only once, in Start, so later changes have no effect on a running manager.
        /// </summary>
        public string HostAddress { get; set; } = string.Empty;
        public int ListenPort { get; set; } = 9723;
        //Internal List of MACs
        protected List<string> ControllerMacList { get; set; } = new List<string>();

        /// <summary>
        /// Internal, so outside the assembly the instance comes from Instance.
        /// </summary>
        internal AzureManager() : base() { }

        /// <summary>
        /// Builds the SpCore manager and starts both timers. Any exception is logged and swallowed,
        /// so a failed bind leaves Z9Manager or the timers unset.
        /// </summary>
        public override void Start()
        {
            try
            {
                Logger.Info("Attempting to bind to interface : {0}:{1}", HostAddress, ListenPort);
                // Combines the listen endpoint and server certificate into the configuration for
                // the SpCore controller manager.
                SpCoreControllerStateMgrConfig config = new SpCoreControllerStateMgrConfig(HostAddress, ListenPort, ServerCertificate);
                // Passes this instance as the observer, which routes unknown-controller rejections
                // to OnUnknownControllerRejected.
                Z9Manager = new SpCoreControllerStateMgr(config, new IgnoreSslErrorsSettings(), this);
                Logger.Info("{0} - Starting AzureManager...");
                // Marks the manager as running. This happens only after Z9Manager has been created
                // without throwing.
                running = true;
                _commandWatcherCallback = new TimerCallback(Instance.CommandWatcher);
                // Both timers use Timeout.Infinite as the period, so each fires once after
                // TIMER_START_DELAY. Each callback re-arms its own timer in a finally block, which
                // keeps a run from overlapping the next and counts the gap from the end of the
                // previous run.
                _commandWatcherTimer = new Timer(_commandWatcherCallback, null, TIMER_START_DELAY, Timeout.Infinite);
                _getControllerTimeCallback = new TimerCallback(Instance.ControllerTimeWatcher);
                _getControllerTimeTimer = new Timer(_getControllerTimeCallback, null, TIMER_START_DELAY, Timeout.Infinite);
            }
            catch (Exception ex)
            {
                // Errors are only logged, so the caller cannot tell that Start failed.
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Needs Start to have created both timers and Z9Manager. The timers are parked first so
        /// neither callback queues more work while the controllers are being stopped.
        /// </summary>
        public override void Stop()
        {
            _commandWatcherTimer.Change(Timeout.Infinite, Timeout.Infinite);
            _getControllerTimeTimer.Change(Timeout.Infinite, Timeout.Infinite);
            // Stops every controller registered with the SpCore manager before the base class
            // finishes its own shutdown.
            Z9Manager.StopAll();
            base.Stop();
        }
        /// <summary>
        /// Registers one controller and returns true only when it was added to both Z9Manager and
        /// _controllers. An ID already in _controllers returns false without logging. Missing
        /// "controllerType" or "controllerPassword" keys, or Start not yet run, throw inside the
        /// try, which logs the error and returns false.
        /// </summary>
        public override bool AddController(string ipAddress, int port, uint controllerID, Dictionary<string, object> parameters)
        {
            bool result = false;
            // A local that is set to true and never changed, so the connection info below always
            // gets IgnoreSslErrorsSettings.
            bool ignoreSslErrors = true;
            try
            {
                // The ID check and the later Add are separate steps, so two concurrent calls with
                // the same ID can both pass this check.
                if (!_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = null;
                    // The value must be a boxed UnityPanelType; otherwise the cast throws and the
                    // call returns false.
                    UnityPanelType controllerType = (UnityPanelType)parameters["controllerType"];
                    Z9.Spcore.Proto.DevMod devMod = Z9.Spcore.Proto.DevMod.DevModAzure;
                    // Chooses the SpCore device model and the controller class together. Example:
                    // ucNetAltera2Door gives DevModAzureApb with an AzureController, and
                    // ucNetOsdpALT4Door gives DevModZkaccOsdpAltus4 with a ZKController.
                    switch (controllerType)
                    {
                        case UnityPanelType.ucNetAltera1Door:
                            devMod = DevMod.DevModAzure;
                            task = new AzureController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetAltera2Door:
                            devMod = DevMod.DevModAzureApb;
                            task = new AzureController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetAltera1DoorIO:
                            devMod = DevMod.DevModZkaccAltus1;
                            task = new ZKController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetAltera2DoorIO:
                            devMod = DevMod.DevModZkaccAltus2;
                            task = new ZKController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetAltera4Door:
                            devMod = DevMod.DevModZkaccAltus4;
                            task = new ZKController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetOsdpALT1DoorIO:
                            devMod = DevMod.DevModZkaccOsdpAltus1;
                            task = new ZKController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetOsdpALT2DoorIO:
                            devMod = DevMod.DevModZkaccOsdpAltus2;
                            task = new ZKController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetOsdpALT4Door:
                            devMod = DevMod.DevModZkaccOsdpAltus4;
                            task = new ZKController(DriverID, controllerID, ipAddress, port);
                            break;
                        case UnityPanelType.ucNetMDIALT:
                            devMod = DevMod.DevModUnity;
                            task = new MDIController(DriverID, controllerID, ipAddress, port);
                            break;
                    }
                    // A panel type with no case leaves task null, so this line throws; the catch
                    // logs the error and the method returns false.
                    task.ControllerType = controllerType;

                    // Optional. It defaults to an empty string and is assigned to the controller
                    // only after registration succeeds.
                    var adminPassword = (string)(parameters.ContainsKey("adminPassword") ? parameters["adminPassword"] : string.Empty);

                    //Parse Password parameters
                    string tPassword = (string)parameters["controllerPassword"];

                    //Parse MAC Address parameter
                    string tMacAddress = parameters.ContainsKey("macAddress") ? (string)parameters["macAddress"] : string.Empty;
                    bool commsTakeover = string.IsNullOrEmpty(tMacAddress);
                    // The connection direction comes from the library's default for the chosen
                    // device model, not from the parameters.
                    bool devInitiatesConnection = SpCoreProtoUtil.DefaultDevInitiatesConnection(devMod);
                    // A MAC is lowercased before it is stored. OnUnknownControllerRejected
                    // lowercases the incoming Id too, so the comparison ignores case.
                    if (!commsTakeover)
                    {
                        AddToMacList(tMacAddress.ToLower());
                    }
                    // Describes the controller to the SpCore manager. It uses the controller
                    // object's Port and a generated name such as "Controller 7".
                    Dev dev = new Dev
                    {
                        DevType = DevType.DtController,
                        DevUse = DevUse.DuAccess,
                        Port = task.Port,
                        DevMod = devMod,
                        Enabled = true,
                        Name = $"Controller {controllerID}",
                        ExtController = new Controller()
                        {
                            ControllerConfig = new ControllerConfig()
                            {
                                DevInitiatesConnection = devInitiatesConnection
                            }
                        }
                    };
                    // The controller password goes into the device configuration that is sent
                    // through the SpCore manager.
                    dev.ExtController.ControllerConfig.Password = tPassword;
                    // Address and MacAddress are set only when supplied, so either one alone is
                    // enough to register the device.
                    if (!string.IsNullOrEmpty(ipAddress))
                    {
                        dev.Address = ipAddress;
                    }
                    if (!string.IsNullOrEmpty(tMacAddress))
                    {
                        dev.MacAddress = tMacAddress.ToLower();
                    }

                    // If either IP Address or MAC Address exists
                    if (!string.IsNullOrEmpty(ipAddress) || !string.IsNullOrEmpty(tMacAddress))
                    {
                        // Marks the device as an SpCore controller and records the takeover choice
                        // derived from the MAC.
                        dev.DevModConfig = new DevModConfig()
                        {
                            Type = DevModConfigType.DevModConfigSpCoreController,
                            ExtSpCoreControllerDevModConfig = new SpCoreControllerDevModConfig()
                            {
                                Takeover = commsTakeover
                            }
                        };
                        // TakeoverStorage is a new SpCoreTakeoverStorage for each controller, so
                        // no takeover state is shared between devices.
                        SpCoreControllerStateConnectionInfo ci = new SpCoreControllerStateConnectionInfo()
                        {
                            Controller = dev,
                            SslSettings = ignoreSslErrors ? new IgnoreSslErrorsSettings() : new NoSslSettings(),
                            TakeoverStorage = new SpCoreTakeoverStorage()
                        };
                        // Registration happens before the controller goes into _controllers. If
                        // Add throws, the controller is never stored and the call returns false,
                        // but its MAC is already in ControllerMacList.
                        ISpCoreControllerState controller = Z9Manager.Add(ci, task);
                        // Gives the controller object its state handle from the manager; later
                        // commands on the controller work through it.
                        task.Controller = controller;
                        // Events and debug messages from the controller go to this manager's
                        // handlers from this point on.
                        task.EventAvailable += HandleControllerEvent;
                        task.DebugMessageAvailable += HandleDebugEvent;
                  
                        task.AdminPassword = adminPassword;
                        // Once the controller is stored, CommandWatcher and the public command
                        // methods can reach it.
                        _controllers.Add(controllerID, task);
                        result = true;
                    }
                    else     // Bad configuration parameters
                    {
                        // Reached when both IP and MAC are empty. Instead of registering the
                        // controller, the manager raises an InitializationFailed driver event. The
                        // "Index" entry is the key of the first stored controller with the same
                        // ControllerID, or the key of a default pair if none matches.
                        UEventArgs args = new UEventArgs()
                        {
                            ControllerID = controllerID,
                            Source = EventSource.Driver,
                            EventTime = DateTime.Now,
                            EventCode = DriverEventCode.InitializationFailed,
                            Parameters = new Dictionary<string, string>
                            {
                                { "Index",  _controllers.Where(x=>x.Value.ControllerID == controllerID).FirstOrDefault().Key.ToString() },
                                { "ControllerID", controllerID.ToString() },
                                { "Error", "Controller not found" },
                            }
                        };
                        RaiseManagerEvent(args);
                    }
                    // Logged whether registration succeeded or the failure event was raised, but
                    // not for an ID that already existed.
                    Logger.Info("Adding Controller. ControllerID = {0}; MAC = [{1}];", controllerID, tMacAddress);
                }
            }
            catch (Exception ex)
            {
                // Any failure on the way, including missing parameter keys, ends here and gives
                // false.
                Logger.Error(ex);
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Disconnects the controller before dropping it from _controllers. Unknown IDs are
        /// ignored, and the method returns false in every case.
        /// </summary>
        public override bool RemoveController(uint controllerID)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                // Its MAC stays in ControllerMacList, so a later rejection of the same device
                // still suppresses the STFU.
                _controllers[controllerID].Disconnect();
                _controllers.Remove(controllerID);
            }
            return false;
        }
        #region AES Comm Methods
        /// <summary>
        /// Timer callback that asks every stored controller for its system time, then re-arms
        /// itself for CONTROLLER_TIME_POLL_INTERVAL.
        /// </summary>
        protected void ControllerTimeWatcher(object placeholder)
        {
            try
            {
                foreach (var controller in _controllers.Values)
                {
                    try
                    {
                        Z9Controller task = controller as Z9Controller;
                        if (controller != null)
                        {
                            // Each controller has its own try block, so one failing controller
                            // does not stop the poll of the rest.
                            task.GetSystemTime();
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception whose message is exactly "stopped" is dropped silently; any
                        // other exception is logged.
                        if (!ex.Message.Equals("stopped"))
                        {
                            Logger.Error(ex);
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
                // Poll controller time again after the poll interval
                _getControllerTimeTimer.Change(CONTROLLER_TIME_POLL_INTERVAL, Timeout.Infinite);
            }
        }
        /// <summary>
        /// Timer callback with two steps. It first drains the manager-wide command queue into the
        /// per-controller queues, then starts queue processing for every controller. It re-arms at
        /// COMMANDWATCHER_HEARTBEAT whatever happens.
        /// </summary>
        protected override void CommandWatcher(object placeholder)
        {
            try
            {
                Logger.Trace("{0} - Commandwatcher timer called");
                // Loops while the queue reports items. A failed TryDequeue ends the drain for this
                // tick, and whatever is left waits for the next heartbeat.
                while (_commandQueue.Count > 0)
                {
                    UCommand command = null;
                    if (!_commandQueue.TryDequeue(out command))
                    {
                        //remove failed, do not retry
                        break;
                    }
                    
                    // Null commands, and commands for IDs not in _controllers, are dropped after
                    // they leave the shared queue.
                    if (command != null && _controllers.ContainsKey(command.ControllerID))
                    {
                        ((Z9Controller)_controllers[command.ControllerID]).QueueCommand(command);
                    }
                }

                // Every stored controller is cast to Z9Controller. A stored controller of another
                // type would throw here, and the catch would skip processing for the rest of this
                // tick.
                foreach (var item in _controllers.Values)
                {
                    Z9Controller tController = (Z9Controller)item;
                    // ProcessQueues runs on the thread pool and is not awaited, so the timer is
                    // re-armed without waiting for processing to finish.
                    Task.Factory.StartNew(() => tController.ProcessQueues());
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                // Re-arming in finally keeps the heartbeat alive after an exception.
                _commandWatcherTimer.Change(COMMANDWATCHER_HEARTBEAT, Timeout.Infinite);
            }
        }
        /// <summary>
        /// Queues a SetInputIgnoreMask command that carries the Input object and the masking flag.
        /// IDs not in _controllers are ignored.
        /// </summary>
        public void InputMasking(uint controllerID, Input input, bool masking)
        {

            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, IPAddress = task.Address };
                    c = new UCommand()
                    {
                        ControllerID = controllerID,
                        IPAddress = task.Address,
                        CommandType = UCommandType.SetInputIgnoreMask
                    };

                    // Parameter names are string keys that the controller side reads back, so they
                    // have to match exactly.
                    c.Parameters.Add("input", input);
                    c.Parameters.Add("masking", masking);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Queues a DooIgnoreMask command that carries the point ID as "deviceId" and the mask type
        /// as "masking".
        /// </summary>
        public void DoorContactMasking(uint controllerID, ushort pointID, DoorMaskType maskType)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand()
                    {
                        ControllerID = controllerID,
                        IPAddress = task.Address,
                        CommandType = UCommandType.DooIgnoreMask
                    };

                    c.Parameters.Add("deviceId", pointID);
                    c.Parameters.Add("masking", maskType);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }
        /// <summary>
        /// Queues a RebootController command with no parameters; the reboot happens only when
        /// CommandWatcher passes the command to the controller and the controller processes it.
        /// </summary>
        public void RebootController(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand()
                    {
                        ControllerID = controllerID,
                        IPAddress = task.Address,
                        CommandType = UCommandType.RebootController
                    };
                    QueueCommand(c);


                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Queues one command, or two when fullDownload is true, and all hardware lists travel
        /// together in a single SetDevicConfigEx command.
        /// </summary>
        public void DownloadHardware(uint controllerID, List<Input> inputs, List<Output> relays, List<Reader> readers, List<AccessPoint> doors, List<SubController> subControllers, bool fullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, IPAddress = task.Address };
                    // For a full download, a DelAllDevic command carrying only the sub-controllers
                    // is queued ahead of the configuration command.
                    if (fullDownload)
                    {
                        c.CommandType = UCommandType.DelAllDevic;
                        c.Parameters.Add("subControllers", subControllers);
                        QueueCommand(c);
                    }
                    // A fresh UCommand is needed because the first one may already sit in the
                    // queue with its own type and parameters.
                    c = new UCommand() { ControllerID = controllerID, IPAddress = task.Address };
                    c.CommandType = UCommandType.SetDevicConfigEx;
                    c.Parameters.Add("inputs", inputs);
                    c.Parameters.Add("outputs", relays);
                    c.Parameters.Add("readers", readers);
                    c.Parameters.Add("doorConfig", doors);
                    c.Parameters.Add("subControllers", subControllers);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }
        /// <summary>
        /// Convenience overload that passes fullDownload = false, so it always queues
        /// AddSetTimeSegment.
        /// </summary>
        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules)
        {
            AddOrModifyTimeschedule(controllerID, pointID, timeSchedules, false);
        }

        /// <summary>
        /// The pointID argument is not placed in the command; only the schedule list travels.
        /// </summary>
        public void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules, bool fullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    // fullDownload true selects DelSetAllTimeSegment, and false selects
                    // AddSetTimeSegment.
                    UCommand c = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = fullDownload ? UCommandType.DelSetAllTimeSegment : UCommandType.AddSetTimeSegment,
                        IPAddress = task.Address
                    };
                    c.Parameters.Add("schedules", timeSchedules);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// An empty trigger list selects the Stfu command type, a non-empty one selects SetLinkEx,
        /// and the macros and clear list are attached in both cases. A null trigger list throws on
        /// Count and is logged.
        /// </summary>
        public void TriggerAndMacros(uint controllerID, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = triggers.Count > 0 ? UCommandType.SetLinkEx : UCommandType.Stfu,
                        IPAddress = task.Address
                    };
                    c.Parameters.Add("triggers", triggers);
                    c.Parameters.Add("macros", procedures);
                    c.Parameters.Add("macrosToClear", proceduresToClear);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Queues an ArmOneAlarmZone command that carries the access levels and the full-download
        /// flag under "FullDownload".
        /// </summary>
        public void DownloadAccessLevels(uint controllerID, List<AccessLevel> accesslevels, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.ArmOneAlarmZone, IPAddress = task.Address };
                    c.Parameters.Add("accessLevels", accesslevels);
                    c.Parameters.Add("FullDownload", isFullDownload);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Queues a SetSystemTimeZone command with the time zone, the NTP flag and the server list.
        /// </summary>
        public void SetControllerTime(uint controllerID, string timezone, bool useNtp, List<string> ntpServer)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.SetSystemTimeZone };
                    c.Parameters.Add("timezone", timezone);
                    c.Parameters.Add("useNTP", useNtp);
                    c.Parameters.Add("ntpServer", ntpServer);
                    c.IPAddress = task.Address;
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Unlike its neighbours this method has no try block, so exceptions reach the caller. A
        /// stored controller that is not a Z9Controller leaves task null and throws on
        /// task.Address.
        /// </summary>
        public void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays)
        {
            if (_controllers.ContainsKey(controllerID))
            {
                // The "as" cast yields null instead of throwing for a non-Z9Controller value.
                Z9Controller task = _controllers[controllerID] as Z9Controller;
                UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.Backup, IPAddress = task.Address };
                c.Parameters.Add("holidays", holidays);
                QueueCommand(c);
            }
        }

        /// <summary>
        /// Converts the point ID to a string, which ChangeDoorMode parses back; for example,
        /// pointID 3 becomes "3" and then door 3.
        /// </summary>
        public void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode) => ChangeDoorMode(controllerID, pointID.ToString(), mode);

        public void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays) { }

        public void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules) { }

        /// <summary>
        /// doorId must parse as an unsigned integer. Text such as "A1" or "-1" makes uint.Parse
        /// throw, which is logged, and nothing is queued.
        /// </summary>
        public void ChangeDoorMode(uint controllerID, string doorId, ReaderMode mode)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    // Parsing happens only after the controller check, so a bad doorId for an
                    // unknown controller raises no error.
                    uint id = uint.Parse(doorId);
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.SetDoorControlState, IPAddress = task.Address };
                    c.Parameters.Add("Door", id);
                    c.Parameters.Add("ReaderMode", mode);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Calls the controller directly on the caller's thread instead of going through the
        /// command queue, so it does not wait for the next CommandWatcher tick.
        /// </summary>
        public void MomentaryUnlock(uint controllerID, string doorId)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                    ((Z9Controller)_controllers[controllerID]).MomentaryUnlock(uint.Parse(doorId));
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Queues a DisarmOneAlarmZone command carrying the card formats; pointID is not included.
        /// </summary>
        public void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.DisarmOneAlarmZone, IPAddress = task.Address };
                    c.Parameters.Add("cardFormats", format);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Queues a RestartComputer command with no parameters.
        /// </summary>
        public void ResetController(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.RestartComputer, IPAddress = task.Address };
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// isFullDownload true queues AppendOneUser, false queues DelSetoneAccessUser, and the
        /// whole user list goes in one command.
        /// </summary>
        public void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = isFullDownload ? UCommandType.AppendOneUser : UCommandType.DelSetoneAccessUser,
                        IPAddress = task.Address
                    };
                    c.Parameters.Add("users", user);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }
        /// <summary>
        /// Queues a SetRelay command with the output object and the requested relay mode.
        /// </summary>
        public void SetControlPoint(uint controllerID, Output cp, RelayMode mode)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.SetRelay, IPAddress = task.Address };
                    c.Parameters.Add("controlPoint", cp);
                    c.Parameters.Add("mode", mode);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Flattens the credentials of all given users into one list and queues it as a single
        /// DelQRCodeUser command.
        /// </summary>
        public void RemoveCredential(uint controllerID, List<Personnel> users)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    List<AccessCredential> creds = new List<AccessCredential>();
                    // For example, two users holding one and two credentials give a list of three.
                    // A user whose Credentials is null makes AddRange throw, and nothing is
                    // queued.
                    users.ForEach(z =>
                    {
                        creds.AddRange(z.Credentials);
                    });
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.DelQRCodeUser, IPAddress = task.Address };
                    c.Parameters.Add("credentials", creds);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }
        /// <summary>
        /// Queues an ExecuteMacro command with the macro number.
        /// </summary>
        public void ExecuteMacro(uint controllerID, int macroId)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.ExecuteMacro, IPAddress = task.Address };
                    c.Parameters.Add("macroId", macroId);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Queues an UpdateFirmware command; only the file path is passed, so the file must be
        /// readable wherever the command is processed.
        /// </summary>
        public void UpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.UpdateFirmware, IPAddress = task.Address };
                    c.Parameters.Add("filePath", filePath);
                    c.Parameters.Add("subcontrollerID", subcontrollerID);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Queues an UpdateLicense command with the file path.
        /// </summary>
        public void UpdateLicense(uint controllerID, string filePath)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.UpdateLicense, IPAddress = task.Address };
                    c.Parameters.Add("filePath", filePath);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Queues a TimeScheduleOverride command carrying the schedule command and schedule ID.
        /// </summary>
        public void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand() { ControllerID = controllerID, CommandType = UCommandType.TimeScheduleOverride };
                    c.Parameters.Add("scheduleCommand", sCommand);
                    c.Parameters.Add("scheduleId", scheduleID);
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Passes the event ID straight to the controller without queueing.
        /// </summary>
        public void ConsumeEvent(uint controllerID, long eventId)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    task.ConsumeEvent(eventId);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Queues a GetEventInfo command with no parameters.
        /// </summary>
        public void GetLogs(uint controllerID)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    UCommand c = new UCommand()
                    {
                        ControllerID = controllerID,
                        CommandType = UCommandType.GetEventInfo,
                        IPAddress = task.Address
                    };
                    QueueCommand(c);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        public void UpdateAPB(int credId, int apbLocation, long modTime, uint originalControllerId)
        {
            // Sends the new APB location and modification time to every controller except the one
            // that reported it. The whole loop sits in one try block, so an exception from one
            // controller skips those after it.
            try
            {
                // Update APB References 
                foreach (UBaseController controller in _controllers.Values.Where(x => x.ControllerID != originalControllerId))
                {
                    // Pass the new APB Location and the Modification Time to each other controller
                    ((Z9Controller)controller).UpdateCredApb(credId, apbLocation, modTime);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Changes the admin password held by the controller object directly, replacing the value
        /// set in AddController.
        /// </summary>
        public void SetAdminPassword(uint controllerID, string password)
        {
            try
            {
                if (_controllers.ContainsKey(controllerID))
                {
                    Z9Controller task = (Z9Controller)_controllers[controllerID];
                    task.AdminPassword = password;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        #endregion
        #region Z9 SpCoreControllerMgr
        /// <summary>
        /// Adds a MAC only when it is non-empty and not already present, so the list holds no
        /// duplicates of the same text.
        /// </summary>
        internal void AddToMacList(string macAddress)
        {
            // Contains compares the argument as given, while the stored value is lowercased, so
            // callers pass lowercase text to keep the duplicate check effective, as AddController
            // does.
            if (!string.IsNullOrEmpty(macAddress) && !ControllerMacList.Contains(macAddress))
            {
                Logger.Info("Adding [{0}] to the MAC List.", macAddress);
                ControllerMacList.Add(macAddress.ToLower());
            }
        }

        /// <summary>
        /// Called by the SpCore manager when a connecting controller is not registered. It decides
        /// from the MAC list and IsCloud whether DoNotSendStfu is set.
        /// </summary>
        void ISpCoreControllerMgrObserver.OnUnknownControllerRejected(Identification identification, UnknownControllerRejectedOptions options)
        {
            // A MAC from AddController marks a configured controller, so it is not sent an STFU.
            if (ControllerMacList.Contains(identification.Id.ToLower()))
            {
                options.DoNotSendStfu = true;
                Logger.Info("Controller rejected connection because it is not polling: {0}", identification.Id);
            }
            else if (IsCloud)
            {
                // In cloud mode no unknown controller is sent an STFU.
                options.DoNotSendStfu = true;
                Logger.Info("Unknown controller rejected connection Not sending STFU because Cloud : {0}", identification.Id);
            }
            else
            {
                // Only when the MAC is unknown and IsCloud is false are the options left as
                // received, so an STFU goes out if the manager's default sends one.
                Logger.Info("Controller rejected connection : {0} - Sending STFU", identification.Id);
            }
        }
        #endregion
    }
}
