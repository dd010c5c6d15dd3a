/*
 * Abstract partial base for drivers that talk to a panel through an ISpCoreControllerState and
 * receive its callbacks as an ISpCoreControllerStateObserver. It maps the driver's panel type to a
 * protocol device model and polls the panel clock. Database-change responses are matched to the
 * command that caused them through PendingCommand by request id, then logged and turned into
 * system events. A DevAll query response refreshes CurrentConfiguration and then replays any
 * events and device-state records that were buffered while the configuration was still empty.
 * Credential state records become "APB" events, and subclasses implement the panel-specific setup
 * operations.
 */
using Google.Protobuf;
using Google.Protobuf.Collections;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using Z9;
using Z9.Protobuf;
using Z9.Spcore.Proto;
using static UCommon.Base.UBaseManager;

namespace DalleMex.Z9SDK
{
    public abstract partial class Z9Controller : UBaseAccessController, ISpCoreControllerStateObserver
    {
        internal readonly int MAX_RETRIES = 3;
        /// <summary>
        /// Readonly 120-second limits fixed per instance; FILE_TIMEOUT is private, so only members
        /// of this class can read it.
        /// </summary>
        private readonly TimeSpan FILE_TIMEOUT = TimeSpan.FromSeconds(120);
        private protected readonly TimeSpan NetworkTimeout = TimeSpan.FromSeconds(120);

        /// <summary>
        /// Both events start unsignaled, and each Set releases a single WaitOne before resetting
        /// itself, so one signal cannot satisfy two waits.
        /// </summary>
        private protected AutoResetEvent PullFileChunkRespEvent = new AutoResetEvent(false);
        private protected AutoResetEvent PushFileChunkRespEvent = new AutoResetEvent(false);

        protected string FirmwarePath { get; set; } = string.Empty;

        private int MaxFileChunkSize { get; set; } = 100;

        private ConcurrentDictionary<int, DateTime> LastDevStateControllerOnline = new ConcurrentDictionary<int, DateTime>();

        /// <summary>
        /// State change before configuration received
        /// </summary>
        protected List<DevStateRecord> StateBuffer { get; set; } = new List<DevStateRecord>();

        /// <summary>
        /// Confirmed Subcontroller. Key is device ID
        /// </summary>
        protected ConcurrentDictionary<int, Z9SubControllerInfo> SubcontrollerInfo { get; set; } = new ConcurrentDictionary<int, Z9SubControllerInfo>();
        /// <summary>
        /// Events held until the configuration is known; OnDbQueryResp drains it when a DevAll
        /// response arrives.
        /// </summary>
        protected List<Evt> EventBuffer { get; set; } = new List<Evt>();

        /// <summary>
        /// Device list from the most recent DevAll query response, without BiometricTemplate and
        /// TsRdr devices. While it is empty, OnDevStateRecords buffers state records instead of
        /// processing them.
        /// </summary>
        internal List<Dev> CurrentConfiguration { get; set; } = new List<Dev>();


        internal Random RequestIdGenerator { get; } = new Random();

        internal string SerialNumber { get; set; } = string.Empty;

        internal string MacAddress { get; set; } = string.Empty;

        internal string Z9FirmwareVersion { get; set; } = string.Empty;

        internal string BaseFirmwareVersion { get; set; } = string.Empty;

        /// <summary>
        /// GetSystemTime reads this value but does not set it. MinValue counts as no request yet,
        /// so the first poll passes the interval check at once.
        /// </summary>
        internal DateTime LastGetTimeReq { get; set; } = DateTime.MinValue;
        internal string AdminPassword { get; set; } = string.Empty;
        internal bool APBEnabled { get; set; } = true;


        /// <summary>
        /// OnCredStateRecord uses this zone to convert the panel's millisecond timestamps into
        /// event times.
        /// </summary>
        protected TimeZoneInfo PanelTimezone;
        protected Dictionary<int, DoorModeType> LastReaderMode { get; set; } = new Dictionary<int, DoorModeType>();

        /// <summary>
        /// Panel-specific operations that each concrete controller must implement.
        /// </summary>
        protected abstract void InitPanel(List<SubController> subs);
        protected abstract void DownloadHardware(List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers);
        protected abstract void CreateAdminAccount();
        protected abstract void SendBranding();

        /// <summary>
        /// Keep track of chunks sent to Z9 controller. Requires the knowledge of how many chunks are to be sent
        /// </summary>
        protected ConcurrentDictionary<long, PushFileChunkResp> FileChunkTracker { get; set; } = new ConcurrentDictionary<long, PushFileChunkResp>();

        /// <summary>
        /// Keep track of chunks asked from Z9 controller. Requires the offset
        /// </summary>
        protected ConcurrentDictionary<long, PullFileChunkResp> PullFileChunkTracker { get; set; } = new ConcurrentDictionary<long, PullFileChunkResp>();

        /// <summary>
        /// Track pending commands so we can deal with them in the OnDbChangeResp stream
        /// </summary>
        protected ConcurrentDictionary<long, UCommandType> PendingCommand { get; set; } = new ConcurrentDictionary<long, UCommandType>();

        /// <summary>
        /// Maps ControllerType to the protocol DevMod; any value not listed falls back to Cp341.
        /// For example, Sp342 gives Cp342Denali and Sp351 gives Reader351Denali.
        /// </summary>
        protected Z9.Spcore.Proto.DevMod PanelType
        {
            get
            {
                Z9.Spcore.Proto.DevMod ret = DevMod.Cp341;
                                switch (ControllerType)
                {
                    case UnityPanelType.Cp341:
                        ret = DevMod.Cp341;
                        break;
                    case UnityPanelType.Cp343:
                        ret = DevMod.Cp343;
                        break;
                    case UnityPanelType.Sp341:
                        ret = DevMod.Cp341Denali;
                        break;
                    case UnityPanelType.Sp342:
                        ret = DevMod.Cp342Denali;
                        break;
                    case UnityPanelType.Sp344:
                        ret = DevMod.Cp344Denali;
                        break;

                    case UnityPanelType.Sp351:
                        ret = DevMod.Reader351Denali;
                        break;
                    case UnityPanelType.Sp352:
                        ret = DevMod.Reader352Denali;
                        break;
                    case UnityPanelType.Sp353:
                        ret = DevMod.Reader353Denali;
                        break;
                    case UnityPanelType.Sp365:
                        ret = DevMod.Cp365Denali;
                        break;
                    case UnityPanelType.Sp334:
                        ret = DevMod.Cp334Denali;
                        break;
                }
                return ret;
            }
        }

        /// <summary>
        /// GetSystemTime sends no time request while this is false.
        /// </summary>
        protected bool Online { get; set; } = false;


        /// <summary>
        /// Protocol connection to the panel; Disconnect calls Stop on it, so it must be assigned
        /// first.
        /// </summary>
        internal ISpCoreControllerState Controller { get; set; }

        internal UnityPanelType ControllerType { get; set; }

        internal bool HasBranding { get; set; } = false;

        /// <summary>
        /// True while a time request is outstanding; GetSystemTime clears it once the last request
        /// is older than twice the poll interval, so a lost reply does not stop polling.
        /// </summary>
        internal bool GetTimeSent { get; set; } = false;

        /// <summary>
        /// A port of 0 is replaced with 443, and any other value is kept as given.
        /// </summary>
        internal Z9Controller(int driverId, uint controllerID, string address, int port)
        {
            DriverID = driverId;
            ControllerID = controllerID;
            Address = address;
            Port = port == 0 ? 443 : port;
        }
        public override void Connect()
        {
        }

        public override void Disconnect()
        {
            // Requires Controller to be set; otherwise this call throws.
            Controller.Stop();
        }

        public override bool NeedsProcessQueue()
        {
            // Waits up to 1 ms on ProcessingCommands and returns true only when that wait fails
            // and the command queue holds at least one command. The wait always runs first because
            // && stops at the first false operand.
            return ProcessingCommands.WaitOne(1) == false && _commandQueue.Count() > 0;
        }

        /// <summary>
        /// Sends at most one time request per poll interval while Online. With an interval of 30 s
        /// and a request at 10:00:00 that was never answered: at 10:00:45 nothing happens, and at
        /// 10:01:01 the flag is cleared and a new request goes out. When LastGetTimeReq is still
        /// MinValue, the stale check is skipped, so a set flag stays set.
        /// </summary>
        internal void GetSystemTime()
        {
            if (GetTimeSent && LastGetTimeReq != DateTime.MinValue)
            {
                // Stale-request check: older than two poll intervals.
                if (LastGetTimeReq.AddSeconds(2 * UBaseManager.CONTROLLER_TIME_POLL_INTERVAL) < DateTime.Now)
                {
                    GetTimeSent = false;
                }
            }

            if (LastGetTimeReq.AddSeconds(UBaseManager.CONTROLLER_TIME_POLL_INTERVAL) < DateTime.Now && GetTimeSent == false && Online)
            {
                // The flag is set before the call, so later polls skip sending while this request
                // is outstanding.
                GetTimeSent = true;
                Controller.GetTimeReq();
            }
        }

        #region OnDbChangeResp
        /// <summary>
        /// Resolves the command that a change response belongs to and logs its outcome. Download
        /// commands for records, time schedules, holidays, credentials, permissions and triggers
        /// set a paired success or failure event code. Most of them also call DBQueryHelper with
        /// the command type; permission commands do not.
        /// </summary>
        public void OnDbChangeResp(ISpCoreControllerState state, DbChange dbChange, DbChangeResp dbChangeResp)
        {
            UEventArgs eventArgs = new UEventArgs();
            eventArgs.ControllerID = ControllerID;
            eventArgs.EventTime = DateTime.Now;
            eventArgs.IPAddress = Address;


            eventArgs.Source = EventSource.ControllerSystem;

            UCommandType commandType = UCommandType.None;
            // Removing the entry means each request id is handled once; when the id is not
            // pending, commandType becomes the enum's default value.
            PendingCommand.TryRemove(dbChange.RequestId, out commandType);

            // Failure needs both a set Exception oneof and non-empty text: an exception case with
            // "timeout" gives false, and an exception case with an empty string still gives true.
            bool success = !((dbChangeResp.ExceptionCase == DbChangeResp.ExceptionOneofCase.Exception) && !string.IsNullOrEmpty(dbChangeResp.Exception));

            switch (commandType)
            {
                case UCommandType.DeleteCredentials:
                case UCommandType.DownloadCredential:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Removed credentials : [{success}]");
                    SystemInfo();
                    break;
                case UCommandType.InitPanel:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Completed init of panel");
                    
                    break;
                case UCommandType.DownloadRecords:
                    // Each event-code pair is ordered success first and failure second, for
                    // example SE060 or SE061 for record downloads.
                    eventArgs.EventCode = success ? "SE060" : "SE061";
                    ConsoleLogger.Info($"Controller [{ControllerID}] - Hardware Downloaded Successful : [{success}]");
                    DBQueryHelper(commandType);
                    break;
                case UCommandType.DownloadCardFormat:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Card Format Downloaded Successful : [{success}]");
                    break;
                case UCommandType.DownloadTimeSchedule:
                case UCommandType.RemoveTimeSchedule:
                    ConsoleLogger.Info($"Controller [{ControllerID}] - Timeschedule Downloaded Successful : [{success}]");
                    eventArgs.EventCode = success ? "SE064" : "SE065";
                    DBQueryHelper(commandType);
                    break;
                case UCommandType.DownloadHolidays:
                    ConsoleLogger.Info($"Controller [{ControllerID}] - Holiday Downloaded Successful : [{success}]");
                    eventArgs.EventCode = success ? "SE066" : "SE067";
                    DBQueryHelper(commandType);
                    break;
                case UCommandType.DownloadCredentialEnd:
                case UCommandType.DownloadCredentials:
                    ConsoleLogger.Info($"Controller [{ControllerID}] - End of Personnel Download");
                    ConsoleLogger.Info($"Controller [{ControllerID}] - Personnel Downloaded Successful : [{success}]");

                    // DownloadCredentialEnd logs, refreshes and queries like DownloadCredentials,
                    // but it sets no event code.
                    if (commandType == UCommandType.DownloadCredentials)
                    {
                        eventArgs.EventCode = success ? "SE062" : "SE063";
                    }
                    SystemInfo();
                    DBQueryHelper(commandType);
                    break;
                // Permission commands raise SE068 or SE069 but issue no follow-up DBQueryHelper
                // call.
                case UCommandType.DownloadPermission:
                case UCommandType.DeletePermission:
                    ConsoleLogger.Info($"Controller [{ControllerID}] - ACL  Downloaded Successful : [{success}]");
                    eventArgs.EventCode = success ? "SE068" : "SE069";
                    break;
                case UCommandType.GetEventRecords:
                    DBQueryHelper(commandType);
                    break;
                case UCommandType.DownloadTriggersMacros:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Triggers and Macros Downloaded Successful : [{success}]");
                    eventArgs.EventCode = success ? "SE072" : "SE073";
                    DBQueryHelper(commandType);
                    break;
                case UCommandType.ResetController:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Factory Reset of controller Successful : [{success}]");
                    break;
                case UCommandType.DeleteAccessLevels:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Clear Access Levels Successful : [{success}]");
                    break;
                case UCommandType.DeleteAllCredential:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Clear Credentials Successful : [{success}]");
                    break;
                case UCommandType.DeleteHardware:
                    ConsoleLogger.Debug($"Controller [{ControllerID}] - Clear Hardware Successful : [{success}]");
                    break;
            }

            // An event is raised only when a switch case changed EventCode from the empty string.
            if (eventArgs.EventCode != string.Empty)
            {
                RaiseEvent(eventArgs);
            }
        }
        #endregion

        #region OnDbQueryResp
        /// <summary>
        /// Checks each "All" flag of the query on its own, so a query that sets several flags has
        /// each matching section handled in turn. Every section except DevAll only writes the
        /// returned records to the log. Most dump sections catch and log their own exceptions, so a
        /// failing section does not stop later ones.
        /// </summary>
        public void OnDbQueryResp(ISpCoreControllerState state, DbQuery dbQuery, DbQueryResp dbQueryResp)
        {
            if (dbQuery.CredAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start Creds from panel\n");
                foreach (Cred dbCreds in dbQueryResp.Cred)
                {
                    ConsoleLogger.Info(dbCreds.ToString());
                }
                ConsoleLogger.Info($"Controller [{ControllerID}] - End Creds from panel\n");
            }
            if (dbQuery.CredTypeAll)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - Start CredType from panel \n");
                foreach (CredType dbCredTYPE in dbQueryResp.CredType)
                {
                    ConsoleLogger.Info(dbCredTYPE.ToString());
                }
                ConsoleLogger.Info($"Controller [{ControllerID}] - End CredType from panel \n");
            }
            if (dbQuery.SchedAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] - Start Sched Dump\n\n ");

                    foreach (Sched dbSched in dbQueryResp.Sched)
                    {
                        ConsoleLogger.Info(dbSched.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] - End Sched Dump\n\n");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }

            if (dbQuery.DevAll)
            {
                // Clear first, so the list holds only the devices from this response.
                CurrentConfiguration.Clear();
                CurrentConfiguration.AddRange(dbQueryResp.Dev.Where(x => x.DevUse != DevUse.BiometricTemplate && x.DevUse != DevUse.TsRdr)); //Filter out BiometricTemplate and TSRdr

                if (EventBuffer.Count > 0)
                {
                    // The buffer is swapped for a new list before processing, so ProcessEvents
                    // works on a detached list and later arrivals go to the fresh buffer.
                    List<Evt> Buffer = EventBuffer;
                    EventBuffer = new List<Evt>();
                    this.ProcessEvents(Buffer);
                }

                // State records are flushed after the buffered events, using the same swap before
                // processing.
                if (StateBuffer.Count > 0)
                {
                    List<DevStateRecord> Buffer = StateBuffer;
                    StateBuffer = new List<DevStateRecord>();
                    this.ProcessDevStateRecord(Buffer);
                }
            }
            if (dbQuery.HolTypeAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start HolidayType  Dump\n\n ");

                    foreach (HolType dbHolType in dbQueryResp.HolType)
                    {
                        ConsoleLogger.Info(dbHolType.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End HolidayType Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }


            if (dbQuery.HolAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start Holiday Dump\n\n ");

                    foreach (Hol dbHol in dbQueryResp.Hol)
                    {
                        ConsoleLogger.Info(dbHol.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End Holiday Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }
            if (dbQuery.DataFormatAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start DataFormat Dump\n\n ");

                    foreach (DataFormat dbDataFormat in dbQueryResp.DataFormat)
                    {
                        ConsoleLogger.Info(dbDataFormat.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End DataFormat Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }

            if (dbQuery.DataLayoutAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start DataLayout Dump\n\n ");
                    foreach (DataFormat dbDataLayout in dbQueryResp.DataFormat)
                    {
                        ConsoleLogger.Info(dbDataLayout.ToString());
                    }
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End DataLayout Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }
            if (dbQuery.CredTemplateAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start CredTemplate  Dump\n\n ");

                    foreach (CredTemplate dbCredTemplate in dbQueryResp.CredTemplate)
                    {
                        ConsoleLogger.Info(dbCredTemplate.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End CredTemplate  Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }
            if (dbQuery.KeyMapAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start Keymap  Dump\n\n ");

                    foreach (KeyMap dbKeyMap in dbQueryResp.KeyMap)
                    {
                        ConsoleLogger.Info(dbKeyMap.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End Keymap  Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }
            if (dbQuery.PolicyAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start Policy Dump\n\n ");

                    foreach (Policy dbPolicy in dbQueryResp.Policy)
                    {
                        ConsoleLogger.Info(dbPolicy.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End Policy Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }
            if (dbQuery.CredReaderDisplayConfigAll)
            {
                try
                {
                    ConsoleLogger.Info($"Controller [{ControllerID}] -  Start LED Configuration Dump\n\n ");

                    foreach (CredReaderDisplayConfig dbCredReaderDisplayConfig in dbQueryResp.CredReaderDisplayConfig)
                    {
                        ConsoleLogger.Info(dbCredReaderDisplayConfig.ToString());
                    }

                    ConsoleLogger.Info($"Controller [{ControllerID}] -  End LED Configuration Dump\n\n ");
                }
                catch (Exception ex)
                {
                    ConsoleLogger.Error(ex);
                }
            }
        }

        /// <summary>
        /// Debug Response to device actions
        /// </summary>
        /// <param name="state"></param>
        /// <param name="devActionReq"></param>
        /// <param name="devActionResp"></param>
        public void OnDevActionResp(ISpCoreControllerState state, DevActionReq devActionReq, DevActionResp devActionResp)
        {
            // Logs only when the response carries non-empty exception text; successful actions
            // produce no output.
            if (devActionResp.ExceptionCase == DevActionResp.ExceptionOneofCase.Exception && !string.IsNullOrEmpty(devActionResp.Exception))
            {
                Logger.Warn("Action : {0}", devActionReq.ToString());
                Logger.Warn("Response: {0}", devActionResp.ToString());
            }
        }
        #endregion

        #region OnDev*Record Handlers
        public void OnDevStateRecords(ISpCoreControllerState state, List<DevStateRecord> devStateRecords)
        {
            // Records arriving before any DevAll response are buffered here and replayed by
            // OnDbQueryResp once the configuration is loaded.
            if (CurrentConfiguration.Count > 0)
            {
                this.ProcessDevStateRecord(devStateRecords);
            }
            else
            {
                StateBuffer.AddRange(devStateRecords);
            }
        }

        public void OnCredHolderStateRecord(ISpCoreControllerState state, RepeatedField<CredHolderStateRecord> credHolderStateRecords)
        {
        }

        /// <summary>
        /// Raises one "APB" event per credential state record. The event time is the record's
        /// last-modified millis converted through PanelTimezone, and the raw millis are kept
        /// alongside it. DeviceID comes from decoding the controlled-area unid, and Data2 carries
        /// the credential unid as text.
        /// </summary>
        public void OnCredStateRecord(ISpCoreControllerState state, RepeatedField<CredStateRecord> credStateRecords)
        {
            foreach (CredStateRecord record in credStateRecords)
            {
                ConsoleLogger.Info($"Controller [{ControllerID}] - CredStateRecord : {record.ToString()}");
                UEventArgs newEvent = new UEventArgs
                {
                    ControllerID = ControllerID,
                    EventTime = UConverter.LinuxTimeToSpecificTimezone(record.CredState.LastModified.Millis, false, PanelTimezone),

                    UnixTimeMillis = record.CredState.LastModified.Millis,
                    SubControllerID = 0,
                    DeviceID = (uint)DecodeZ9Id(record.CredState.ControlledAreaUnid).DeviceID,

                    Data2 = record.CredUnid.ToString(),
                    EventCode = "APB"
                };

                // Raised separately for each record, in the order the records arrive.
                RaiseEvent(newEvent);
            }
        }
        #endregion
    }
}
