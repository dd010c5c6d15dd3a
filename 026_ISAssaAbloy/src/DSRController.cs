/*
 * Abstract base for a controller that turns queued ISCommand objects into calls on abstract device
 * operations that subclasses implement. Callers add work through QueueCommand, and
 * NeedsProcessQueue reports when a ProcessQueues call has something to do. Each ProcessQueues call
 * first starts an asynchronous system-status request once per heartbeat interval. It raises a
 * communication-status event and marks the controller disconnected after too many missed
 * heartbeats, then dequeues and dispatches at most one command while Connected. Results reach
 * listeners through EventAvailable, and helpers build and parse fixed-prefix GUID-style
 * identifiers and random hex strings for them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using IS2000Common;
using IS2000Common.Enums;
using IS2000Common.AccessControl;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Threading;
using IS2000Common.BaseClass;
using System.Security.Cryptography;

namespace ISAssaAbloy
{
    /// <summary>
    /// Subclasses supply the device-specific work through the abstract members; this class owns the
    /// command queue, the heartbeat bookkeeping and the identifier formats.
    /// </summary>
    public abstract class DSRController : WebAccessControlController
    {
        #region DSR Constants 
        
        /// <summary>
        /// Measured in seconds, since it is applied with AddSeconds to _lastSystemTimeRequest in
        /// ProcessQueues and NeedsProcessQueue.
        /// </summary>
        internal static readonly int SYTEM_HEARTBEAT_INTERVAL = 10;
        /// <summary>
        /// The comparison is strictly greater-than, so the status event fires when MissedHeartbeat
        /// reaches 6, not 5.
        /// </summary>
        internal static readonly int MAX_MISSED_HEARTBEATS = 5;
        internal static readonly int MAX_SERVICE_TIME_MINUTES = 3;
        internal static readonly string DSR_SERVICE_ACCESSCONTROL = "/dsr/AccessControl";
        internal static readonly string DSR_SERVICE_MANAGEMENT = "/dsr/Management";
        internal static readonly string ALWAYS_TIME_SCHEDULE = "ffffffff-ffff-ffff-ffff-ffffffffffff";
        internal static readonly string DSR_INI_FILE = "dsr2000.ini";

        #endregion DSR Constants

        #region DSR Auto Schedule Constants

        protected static readonly int TAKE = 30;

        #endregion DSR Auto Schedule Constants

        /// <summary>
        /// One static generator is shared by every instance; GenerateRandomHexNumber draws holiday
        /// ID suffixes from it.
        /// </summary>
        protected static RNGCryptoServiceProvider RandomGenerator = new RNGCryptoServiceProvider();

        #region Instance Fields
        /// <summary>
        /// Guards the heartbeat block in ProcessQueues, so two overlapping calls cannot both start
        /// a status request or both raise the lost-communication event.
        /// </summary>
        protected object _systemOnlineObject = new object();
        /// <summary>
        /// Passed to GetAuditTrail as the point from which the audit trail is requested.
        /// </summary>
        protected DateTime _lastEventTime = DateTime.MinValue;
        /// <summary>
        /// Starts at DateTime.MinValue, so the first check in ProcessQueues or NeedsProcessQueue
        /// always finds a status request due; it is also reset when the missed-heartbeat event
        /// fires.
        /// </summary>
        protected DateTime _lastSystemTimeRequest = DateTime.MinValue;
        /// <summary>
        /// Per-lock data keyed by a string lock identifier.
        /// </summary>
        protected Dictionary<string, LockLookup> LockProperties {get;set;} = new Dictionary<string, LockLookup>();
        protected string _username = string.Empty;
        protected string _password = string.Empty;

        #endregion Instance Fields
        #region Protected Constructors

        protected DSRController()
        {

        }

        #endregion Protected Constructors

        #region Protected Properties

        /// <summary>
        /// A concurrent FIFO, so QueueCommand can enqueue on one thread while ProcessQueues
        /// dequeues on another.
        /// </summary>
        protected ConcurrentQueue<ISCommand> CommandQueue { get; set; } = new ConcurrentQueue<ISCommand>();
        /// <summary>
        /// Searched by LockIsPresent.
        /// </summary>
        protected List<string> LockIDs { get;  set; } = new List<string>();
        protected bool _reconnectRealtime;
        /// <summary>
        /// Set to true just before the asynchronous status request starts; while it is true,
        /// neither ProcessQueues nor NeedsProcessQueue treats a new request as due.
        /// </summary>
        protected bool _systemStatusRequested = false;
        protected static ISINIFile _iniFile;
        protected List <string> _doorsBolted = new List<string>();
        /// <summary>
        /// Holds the time of the last event and the firmware version recorded for one lock.
        /// </summary>
        protected class LockLookup
        {
            internal DateTime LastEvent {get;set;} = DateTime.MinValue;
            internal int FirmwareVersion { get; set; }
        }

        #endregion Protected Properties
        #region Private Properties

        /// <summary>
        /// Matches the signature of GetSystemStatus, so that method can be run through the
        /// delegate's BeginInvoke in ProcessQueues.
        /// </summary>
        private delegate void ProcessSystemStatus();
        protected List<string> WifiLockList { get; set; } = new List<string>();

        #endregion Private Properties

        internal string ServerVersion { get; set; }

        #region Internal Queues

        /// <summary>
        /// Only enqueues and logs the new count; nothing runs until ProcessQueues is next called.
        /// </summary>
        internal void QueueCommand(ISCommand cmd)
        {
            CommandQueue.Enqueue(cmd);
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.ConnectionListener, string.Format("{0} - Controller [{1}] - Command Queued - Count = [{2}]; CommandType = [{3}]", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.ControllerID, CommandQueue.Count, cmd.CommandType));
        }

        /// <summary>
        /// Runs one processing pass: the heartbeat checks under the lock, then at most one command;
        /// the finally block clears ProcessingQueue on every exit path.
        /// </summary>
        internal void ProcessQueues()
        {
            string commandType = string.Empty;
            Stopwatch watch = new Stopwatch();
                watch.Start();
            Guid watcher = Guid.NewGuid();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Dispatcher, string.Format("{0} - Controller {1} -  ProcessQueue Called.  Commands Queued:{3} ProcessingQueue:{4} _lastSystemTimeRequest:{2} ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.ControllerID, _lastSystemTimeRequest.ToString("MMM dd, yyyy HH:mm:ss:fff"), _commandQueue.Count, ProcessingQueue));
            lock (_systemOnlineObject)
            {
                // Example: if the last request was at 12:00:00, a call at 12:00:11 starts a new
                // one (12:00:10 is earlier than 12:00:11), while a call at 12:00:09 does not.
                if (_lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < DateTime.Now && !_systemStatusRequested)
                {
                    _systemStatusRequested = true;
                    ProcessSystemStatus myAction = this.GetSystemStatus;
                    AsyncCallback callback = new AsyncCallback(FinishedProcessingSystemStatus);
                    // The delegate is passed as the async state so FinishedProcessingSystemStatus
                    // can call EndInvoke on it; GetSystemStatus runs off the caller's thread.
                    IAsyncResult async = myAction.BeginInvoke(callback, myAction);
                }

                // Builds a ControllerComStatus message whose "event0" value joins seven
                // pipe-separated fields. It resets the counter and the request time, raises the
                // event, and sets Connected to false, so the dispatch below is skipped until
                // Connected is set again.
                if (MissedHeartbeat > MAX_MISSED_HEARTBEATS && Connected)
                {
                    ISMessage message = new ISMessage();
                    message.ControllerID = this.ControllerID;
                    message.CommandType = ISCommandType.ControllerComStatus;
                    message.IPAddress = this.Address;
                    message.PointType = ISPoint.Controller;
                    message.results.Add("event0", string.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}", "PO003", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), this.ControllerID.ToString(), "CONTROLLER", "", "", ""));
                    MissedHeartbeat = 0;
                    _lastSystemTimeRequest = DateTime.Now;
                    NewEvent(new ISMessageArgs() { message = message });
                    this.Connected = false;
                }
            }
            try
            {
                // Only one command is handled per call; while disconnected, commands stay queued
                // untouched.
                if (CommandQueue.Count != 0 && Connected)
                {
                    ISCommand cmd;
                    // TryDequeue can fail if another thread emptied the queue after the Count
                    // check; the early return still runs the finally block.
                    if (!CommandQueue.TryDequeue(out cmd))
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.ConnectionListener, string.Format("{0} - {1} - Could not dequeue command for Controller", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.ControllerID));
                        return;
                    }
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.ConnectionListener, string.Format("{0} - ProcessQueues() - Controller [{1}] - Command Dequeued - Count = [{2}]; CommandType : [{3}]",DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), ControllerID, CommandQueue.Count, cmd.CommandType));

                    commandType = cmd.CommandType.ToString();
                    string doorID = string.Empty;

                    // DoorID is optional; commands without it pass an empty string to the
                    // handlers.
                    if (cmd.Parameters.ContainsKey("DoorID"))
                    {
                        doorID = (string)cmd.Parameters["DoorID"];
                    }
                    // Command types in the first group are dequeued and dropped with no action,
                    // and any type not listed in the switch is dropped the same way.
                    switch (cmd.CommandType)
                    {
                        case ISCommandType.AddedUserToPanel:
                        case ISCommandType.DeletedUserFromPanel:
                        case ISCommandType.ArmPanel:
                        case ISCommandType.DisarmPanel:
                        case ISCommandType.ChangeSpecificUserCardNumber:
                        case ISCommandType.ChangePanelHostPortNumber:
                        case ISCommandType.ConnectToNewPanel:
                        case ISCommandType.CreateSite:
                        case ISCommandType.GetReaderStatus:
                        case ISCommandType.GetPartitionStatus:
                        case ISCommandType.GetPoint:
                        case ISCommandType.PerformOutputFunction:
                        case ISCommandType.SendHearbeat:
                        case ISCommandType.SaveNewControllerSettings:
                        case ISCommandType.ControllerComStatus:
                         break;
                        case ISCommandType.DirectoryCount:
                            GetUserCount(doorID);
                            break;
                        case ISCommandType.ConfirmDoor:
                            ConfirmDoor(doorID);
                            break;
                        case ISCommandType.ControllerInfo:
                            GetControllerInfo();
                            break;
                        case ISCommandType.DoorList:
                            GetDoorList();
                            break;
                        case ISCommandType.PulseRelay:
                            // These parameter casts throw if the key is missing or holds another
                            // type; the catch below logs the exception, and because the command
                            // was already dequeued it is not retried.
                            long duration = (long)cmd.Parameters["Duration"];
                            PulseRelay(doorID, duration);
                            break;
                        case ISCommandType.DoorModeChange:
                            ISReaderMode mode = (ISReaderMode)cmd.Parameters["ReaderMode"];
                            ChangeReaderMode(doorID, mode);
                            break;
                        case ISCommandType.AddOrModifySchedule:
                            List<ISDeviceGroupArea> deviceGroupArea = (List<ISDeviceGroupArea>)cmd.Parameters["deviceGroupArea"];
                            AddOrModifyDoorSchedule(deviceGroupArea);
                            break;
                        case ISCommandType.AddOrModifyHolidays:
                            // Holidays are read from the "deviceGroupArea" key. Door schedules are
                            // refreshed right after adding them, so the doors pick up the new
                            // holidays.
                            List<SubtractiveSchedule> subSchedule = (List<SubtractiveSchedule>)cmd.Parameters["deviceGroupArea"];
                            AddHoliday(subSchedule);
                            RefreshDoorSchedule();
                            break;
                        case ISCommandType.AddedUser:                            
                            List<ISUser> userToAdd = (List<ISUser>)cmd.Parameters["UserList"];
                            AddOrModifyUser(userToAdd);
                            break;
                        case ISCommandType.FullUserDownload:
                            List<ISUser> fullBunch = (List<ISUser>)cmd.Parameters["UserList"];
                            FullDownloadUsers(fullBunch);
                            break;
                        case ISCommandType.RemovedUser:
                            ISUser userToRemove = (ISUser)cmd.Parameters["UserToRemove"];
                            RemoveUser(userToRemove);
                            break;
                        case ISCommandType.ReestablishCommunication:
                            // Unregistering before registering gives a fresh callback registration
                            // instead of a second one on top of the old.
                            UnregisterCallback();
                            RegisterCallback();
                            break;
                        // Both this case and BulkAddOrModifyTimeSchedule go to
                        // AddOrModifyTimeschedule; only AddOrModifyTimeSchedules uses the bulk
                        // method.
                        case ISCommandType.AddOrModifyTimeSchedule:
                            List<ISTimeSchedule> TimeSchedules1 = (List<ISTimeSchedule>)cmd.Parameters["TimeSchedules"];
                            AddOrModifyTimeschedule(TimeSchedules1);
                            break;
                        case ISCommandType.BulkAddOrModifyTimeSchedule:
                            List<ISTimeSchedule> TimeSchedules2 = (List<ISTimeSchedule>)cmd.Parameters["TimeSchedules"];
                            AddOrModifyTimeschedule(TimeSchedules2);
                            break;
                        case ISCommandType.AddOrModifyTimeSchedules:
                            List<ISTimeSchedule> TimeSchedules3 = (List<ISTimeSchedule>)cmd.Parameters["TimeSchedules"];
                            BulkAddOrModifyTimeschedule(TimeSchedules3);
                            break;
                        case ISCommandType.BulkAddOrModifyAccessLevel:
                            List<ISAccessLevel> accessLevelList = (List<ISAccessLevel>)cmd.Parameters["AccessLevels"];
                            BulkAddOrModifyAccessLevel(accessLevelList);
                            break;
                        case ISCommandType.FullAccessLevelDownload:
                            List<ISAccessLevel> accessLevelsDownload = (List<ISAccessLevel>)cmd.Parameters["AccessLevels"];
                            FullDownloadAccessLevel(accessLevelsDownload);
                            break;
                        case ISCommandType.RemoveAccessLevel:
                            List<ISAccessLevel> accessLevelsToRemove = (List<ISAccessLevel>)cmd.Parameters["AccessLevels"];
                            RemoveAccessLevel(accessLevelsToRemove);
                            break;
                        case ISCommandType.ReloadDoor:
                            List<string> doors =  (List<string>)cmd.Parameters["Doors"];
                            ReloadDoorInfo(doors);
                            break;
                        case ISCommandType.UpdateControllerConfiguration:
                            AssaLockSettings settings = (AssaLockSettings)cmd.Parameters["LockSettings"];
                            UpdateControllerSettings(doorID, settings);
                            break;
                        case ISCommandType.RemoveAccessPoint:
                            RemoveAccessPoint(doorID);
                            break;
                        case ISCommandType.ClearController:
                            ClearController();
                            break;
                        case ISCommandType.ClearSchedule:
                            ClearDoorSchedule();
                            break;
                        case ISCommandType.SetData:
                            ProcessSetDataCommand(cmd);
                            break;
                        case ISCommandType.RefreshSchedule:
                            RefreshDoorSchedule();
                            break;
                        case ISCommandType.RemoveTimeSchedule:
                            // The time schedule removal takes cmd.PointID as well as the schedule
                            // list.
                            DeleteTimeSchedule(cmd.PointID, (List<ISTimeSchedule>)cmd.Parameters["TimeSchedules"]);
                            break;
                        case ISCommandType.RemoveHoliday:
                            RemoveHoliday((List<ISHoliday>)cmd.Parameters["Holidays"]);
                            break;
                        case ISCommandType.AuditTrail:
                            GetAuditTrail(_lastEventTime);
                            break;
                        case ISCommandType.RebootController:
                            RebootController();
                            break;
                        case ISCommandType.UpdateCardFormat:
                            ModifyCardFormat((List<ISCardFormat>)cmd.Parameters["CardFormats"]);
                            break;
                    }
                }
                return;
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
                return;
            }
            finally
            {
                // Runs after the early returns and the catch as well. Elapsed time is logged only
                // when a command was actually dequeued, since commandType is set only then.
                ProcessingQueue = false;
                if (commandType != string.Empty) Logger.Instance.LoggerWriteLine(ISLoggingLevel.Queue, string.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, commandType, watch.ElapsedMilliseconds, watcher));
            }
        }

        #endregion Internal Queues

        /// <summary>
        /// Device operations that ProcessQueues dispatches to; each subclass implements them for
        /// its own transport.
        /// </summary>
        protected abstract void RegisterCallback();
        protected abstract void UnregisterCallback();
        protected abstract void ConfirmDoor(string doorID);

        protected abstract void GetUserCount(string doorID);
        /// <summary>
        /// Invoked asynchronously from ProcessQueues through the ProcessSystemStatus delegate, not
        /// on the caller's thread.
        /// </summary>
        protected abstract void GetSystemStatus();

        protected abstract string MatchCardLookupDatabase(string doorId, string cardRaw);
        protected abstract void GetControllerInfo();
        internal abstract void PulseRelay(string doorID, long duration);
        internal abstract void ParseRealtimeUpdate(XElement pointStatus);
        protected abstract void AddOrModifyDoorSchedule(List<ISDeviceGroupArea> areas);
        protected abstract void ChangeReaderMode(string doorID, ISReaderMode readerMode);
        protected abstract void AddHoliday(List<SubtractiveSchedule> subSchedule);
        protected abstract void FullDownloadUsers(List<ISUser> users);
        protected abstract void BulkAddOrModifyTimeschedule(List<ISTimeSchedule> timeSchedules);
        protected abstract void BulkAddOrModifyAccessLevel(List<ISAccessLevel> accessLevels);
        protected abstract void FullDownloadAccessLevel(List<ISAccessLevel> accessLevels);
        protected abstract void GetDoorList();
        protected abstract void RefreshDoorSchedule();
        protected abstract void RemoveAccessLevel(List<ISAccessLevel> accessLevels);
        protected abstract void UpdateControllerSettings(string doorID, AssaLockSettings settings);
        protected abstract void RemoveAccessPoint(string doorID);
        protected abstract void ReloadDoorInfo(List<string> doorID);
        protected abstract void ProcessSetDataCommand(ISCommand cmd);
        protected abstract void ClearDoorSchedule();

        #region DSR AssaLock Distinct Methods

        protected abstract void ClearController();

        #endregion

        #region Door Abstract Methods
        internal abstract void ParseRealtimeEvent(XElement node, string doorID);

        #endregion

        #region DSR Auto Schedule Support Methods

        protected abstract string RemoveDayPeriod(int scheduleId, int interval, string[] dayPeriodsInDSR);

        #endregion DSR Auto Schedule Support Methods

        internal event EventHandler<ISMessageArgs> EventAvailable;
        /// <summary>
        /// Copies the handler to a local first, so a subscriber removed between the null check and
        /// the call cannot cause a null invocation. Handlers run synchronously on the calling
        /// thread.
        /// </summary>
        protected virtual void NewEvent(ISMessageArgs arg)
        {
            EventHandler<ISMessageArgs> handler = EventAvailable;
            if (handler!=null)
            {
                handler(this, arg);
            }
        }

        /// <summary>
        /// Linear search of LockIDs with exact string comparison.
        /// </summary>
        internal bool LockIsPresent(string id)
        { return LockIDs.Contains(id); }

        #region DSR Lock Methods

        /// <summary>
        /// Each access level becomes 4 lowercase hex digits and yields three IDs for VIP users or
        /// two otherwise, kept level by level. Example: level 10 gives "000a", so a non-VIP user
        /// gets "00000000-0000-0002-000a" and "00000000-0000-2002-000a". No levels gives an empty
        /// array.
        /// </summary>
        protected string[] GenerateAccessLevels(ISUser user, bool isVIP)
        {
            List<string> accessLevel = new List<string>();
            foreach(ushort i in user.AccessLevels)
            {
                if (isVIP)
                {
                    accessLevel.Add(GetAssaAbloyID(i.ToString("x4"), AssaAbloyIDType.VipAuthorityLevel));
                    accessLevel.Add(GetAssaAbloyID(i.ToString("x4"), AssaAbloyIDType.DoubleTapVipAuthorityLevel));
                    accessLevel.Add(GetAssaAbloyID(i.ToString("x4"), AssaAbloyIDType.DoubleTapLevel));
                }
                else
                {
                    accessLevel.Add(GetAssaAbloyID(i.ToString("x4"), AssaAbloyIDType.AuthorityLevel));
                    accessLevel.Add(GetAssaAbloyID(i.ToString("x4"), AssaAbloyIDType.DoubleTapLevel));
                }
            }
            return accessLevel.ToArray();
        }


        #endregion DSR Lock Methods

        /// <summary>
        /// Draws ceil(n/2) random bytes, and BitConverter gives two uppercase hex digits per byte
        /// once the dashes are removed. For an odd length the first digit is dropped. Example: 12
        /// gives 6 bytes and 12 digits; 5 gives 3 bytes and 6 digits, trimmed to 5.
        /// </summary>
        protected string GenerateRandomHexNumber(int hexLength)
        {
            byte[] buffer = (hexLength % 2 == 0) ? new byte[hexLength/2] : new byte[hexLength / 2 + 1];
            RandomGenerator.GetBytes(buffer);
            string result = BitConverter.ToString(buffer).Replace("-", string.Empty);

            if (hexLength % 2 != 0)
            {
                return result.Substring(1);
            }
            return result;
        }

        //IDType is used to determine what part of the ID should be changed.
        internal string GetAssaAbloyID(string s, AssaAbloyIDType idType)
        {
            // Each case lowercases the input and places it after a fixed prefix for its type.
            // Example: User with "1F" gives "00000000-0000-0001-0000-1f". Holiday also appends a
            // random 12-digit segment, so repeated calls give different IDs, and types not listed
            // here return the input unchanged and not lowercased.
            switch (idType)
            {
                case AssaAbloyIDType.User:
                    s = string.Format("00000000-0000-0001-0000-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.AuthorityLevel:
                    s = string.Format("00000000-0000-0002-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.VipAuthorityLevel:
                    s = string.Format("00000000-0000-1002-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.DoubleTapLevel:
                    s = string.Format("00000000-0000-2002-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.DoubleTapVipAuthorityLevel:
                    s = string.Format("00000000-0000-3002-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.DayPeriod:
                    s = string.Format("00000000-0000-0003-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.Holiday:
                    s = string.Format("00000000-0000-0004-{0}-{1}", s.ToLower(), GenerateRandomHexNumber(12).ToLower());
                    break;
                case AssaAbloyIDType.HolidayGroup:
                    s = string.Format("00000000-0000-0005-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.Schedule:
                    s = string.Format("00000000-0000-0006-0000-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.AccessPointMode:
                    s = string.Format("00000000-0000-0007-0000-{0}", s.ToLower());
                    break;
                case AssaAbloyIDType.ReaderMode:
                    s = string.Format("00000000-0000-0007-0001-{0}", s.ToLower());
                    break;
            }
            return s;
        }

        /// <summary>
        /// Only the user prefix is recognised; every other string, including other prefixes built
        /// by GetAssaAbloyID, maps to Unknown.
        /// </summary>
        internal AssaAbloyIDType AssaTypeOf(string s)
        {
            if (s.StartsWith("00000000-0000-0001-0000-")) return AssaAbloyIDType.User;
            return AssaAbloyIDType.Unknown;
        }

        /// <summary>
        /// For user IDs, the text after the 24-character prefix is parsed as hex and returned in
        /// decimal, reversing the User case of GetAssaAbloyID. Example:
        /// "00000000-0000-0001-0000-1f" gives "31". Other IDs are returned as they are, null or
        /// empty gives an empty string, and a non-hex remainder makes Convert.ToInt32 throw.
        /// </summary>
        protected string IDtoInt(string s)
        {
            string toRet = string.Empty;
            if (!string.IsNullOrEmpty(s))
            {
                if (s.StartsWith("00000000-0000-0001-0000"))
                {
                    toRet = Convert.ToInt32(s.Substring(24), 16).ToString();
                }
                else
                {
                    toRet = s;
                }
            }
            return toRet;
        }


        /// <summary>
        /// Because &amp;&amp; binds tighter than ||, a due status request returns true even while
        /// ProcessingQueue is set; queued commands count only when no pass is running.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            return (!ProcessingQueue && CommandQueue.Count != 0 || (_lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < DateTime.Now && !_systemStatusRequested));
        }

        /// <summary>
        /// Any exception from UnregisterCallback is swallowed, so Stop always returns normally.
        /// </summary>
        internal void Stop()
        {
            try
            {
                UnregisterCallback();
            }
            catch
            { }

        }


        /// <summary>
        /// Completes the asynchronous GetSystemStatus call; exceptions it threw surface at
        /// EndInvoke and are discarded here.
        /// </summary>
        protected void FinishedProcessingSystemStatus(IAsyncResult ar)
        {
            try
            {
                ProcessSystemStatus caller = (ProcessSystemStatus)ar.AsyncState;
                caller.EndInvoke(ar);
            }
            catch { }
        }

        #region Public Properties
        /// <summary>
        /// Gates both command dispatch and the missed-heartbeat event in ProcessQueues, which sets
        /// it to false when that event fires.
        /// </summary>
        protected bool Connected { get; set; }
        internal List<AssaDecodeFormat> CardFormats { get; set; }
        #endregion Public Properties

        /// <summary>
        /// Parses Address on every call, so an Address that is not an IP literal makes
        /// IPAddress.Parse throw. Only the address is compared and the endpoint's port is ignored.
        /// </summary>
        internal bool IsIPMatch(System.Net.IPEndPoint endpoint)
        {
            System.Net.IPAddress add = System.Net.IPAddress.Parse(this.Address);

            return endpoint.Address.Equals(add);
        }

        /// <summary>
        /// Compared against MAX_MISSED_HEARTBEATS in ProcessQueues and reset to 0 when the status
        /// event fires.
        /// </summary>
        protected int MissedHeartbeat { get; set; }
        internal int CallbackPort { get; set; }
        internal bool SSL { get; set; }
    }

}
