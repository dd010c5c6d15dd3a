/*
 * Holds commands queued by the manager and log retrievals queued by callbacks or GetDoorEvents in
 * concurrent queues until ProcessQueues drains them, commands first, guarded by the
 * ProcessingCommands flag. ProcessSingleCommand dispatches each command by type onto abstract
 * operations that a concrete router version implements. DSRLocks, keyed by router lock id, links
 * each lock to its IS2000 sub-controller number and newest event time. GetLockId reads that link
 * backwards, while ProcessDsrLogEntries turns a lock's log entries into IS2000 events and advances
 * that time. GetAssaAbloyID and GetAssaCredentialID derive router ids from IS2000 numbers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Xml.Linq;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;

// Imported by DSR8Controller; holds no types.
namespace DalleMex.Interface { }

namespace DalleMex.AssaDSR
{
    /// <summary>Kinds of router entity ids the driver derives from IS2000 numbers (see GetAssaAbloyID).</summary>
    internal enum AssaAbloyIDType
    {
        User,
        AuthorityLevel,
        DoubleTapLevel,
        VipAuthorityLevel,
        DoubleTapVipAuthorityLevel,
        DayPeriod,
        Schedule,
        Holiday,
        HolidayGroup,
        AccessPointMode,
        ReaderMode,
        /// <summary>
        /// Any kind without a case in GetAssaAbloyID, this one included, gets the input string back
        /// unchanged.
        /// </summary>
        Unknown
    }

    /// <summary>
    /// Base of the door service router controllers: the command queue that the manager fills, the dispatch of its
    /// commands onto the router operations a version implements, the lock list (DSRLocks) and the queued log retrievals
    /// that the manager's callback listener fills.
    /// </summary>
    internal abstract class BaseDSRController : UBaseAccessController
    {
        protected static readonly int TAKE = 30;
        internal static readonly int MAX_MISSED_HEARTBEATS = 5;
        internal static readonly int MAX_SERVICE_TIME_MINUTES = 3;
        internal static readonly string DSR_SERVICE_ACCESSCONTROL = "/dsr/AccessControl";
        internal static readonly string DSR_SERVICE_MANAGEMENT = "/dsr/Management";
        internal static readonly string ALWAYS_TIME_SCHEDULE = "ffffffff-ffff-ffff-ffff-ffffffffffff";

        /// <summary>
        /// Keyed by router lock id, since ProcessQueues and ProcessDsrLogEntries look locks up by
        /// it. Being a ConcurrentDictionary, enumerating it in GetLockId and GetDoorEvents does not
        /// throw if entries change meanwhile.
        /// </summary>
        internal ConcurrentDictionary<string, DSRLockInfo> DSRLocks { get; } = new ConcurrentDictionary<string, DSRLockInfo>();
        /// <summary>
        /// Filled by GetDoorEvents and the callback side; drained in ProcessQueues only after the
        /// command queue has been emptied.
        /// </summary>
        internal ConcurrentQueue<EventRetrieval> QueuedEventRetrieve { get; } = new ConcurrentQueue<EventRetrieval>();
        internal ManualResetEvent HeartbeatRequested { get; } = new ManualResetEvent(false);
        internal int CallbackPort { get; set; }
        internal string CallbackUrl { get; set; }
        protected bool SSL { get; set; }
        protected int MissedHeartbeats { get; set; }
        protected DateTime LastEventTime { get; set; } = DateTime.MinValue;
        /// <summary>Alarm family log codes (names) that become events; filled by the version's controller.</summary>
        protected List<string> ALARM_EVENTS_STR { get; } = new List<string>();

        protected BaseDSRController()
        {
            // Creates the inherited command queue before NeedsProcessQueue or ProcessQueues can
            // read its Count.
            _commandQueue = new ConcurrentQueue<UCommand>();
        }

        /// <summary>Starts the link: the first heartbeat brings the controller online and loads its doors and logs.</summary>
        internal void CompleteStartup()
        {
            Connect();
        }

        public override void Connect()
        {
            // Sends no connection request of its own and does not set Connected. It only runs the
            // version's GetSystemTime.
            GetSystemTime();
        }

        public override void Disconnect()
        {
            // The callback is dropped before Connected goes false. Once it is false, both drain
            // loops in ProcessQueues stop taking items.
            UnregisterCallback();
            Connected = false;
        }

        /// <summary>The router lock that stands for an IS2000 sub-controller (door) number.</summary>
        internal string GetLockId(ushort pointID)
        {
            // Linear scan that returns the first lock whose address equals pointID, or null when
            // none matches. A lock with no address never matches. For example, pointID 3 finds the
            // lock whose SubcontrollerAddress is 3.
            foreach (DSRLockInfo info in DSRLocks.Values)
            {
                if (info.SubcontrollerAddress == pointID) return info.LockId;
            }
            return null;
        }

        public override bool NeedsProcessQueue()
        {
            // True only when connected, something is queued, and no pass is running. WaitOne(1)
            // waits at most one millisecond and returns true while ProcessingCommands is set,
            // meaning a pass is under way.
            return Connected && (_commandQueue.Count > 0 || QueuedEventRetrieve.Count > 0) && !ProcessingCommands.WaitOne(1);
        }

        /// <summary>Runs the queued commands, then the log retrievals the router's callbacks asked for.</summary>
        public override void ProcessQueues()
        {
            // ProcessingCommands serves as a busy flag: if another pass has set it, this call
            // returns at once and leaves both queues untouched.
            if (ProcessingCommands.WaitOne(1)) return;
            try
            {
                ProcessingCommands.Set();
                UCommand cmd;
                // Connected is tested before every dequeue, so a disconnect stops the loop and
                // leaves the remaining commands queued. Commands added during the loop are still
                // run, since TryDequeue keeps succeeding.
                while (Connected && _commandQueue.TryDequeue(out cmd))
                {
                    ProcessSingleCommand(cmd);
                }
                EventRetrieval retrieval;
                while (Connected && QueuedEventRetrieve.TryDequeue(out retrieval))
                {
                    // An update notice (no time) reads the lock's unread logs; an event reads its logs from that time on.
                    if (retrieval.EventTime == DateTime.MinValue || !DSRLocks.ContainsKey(retrieval.LockID))
                    {
                        // Also taken for a lock missing from DSRLocks. A lock whose LastEventTime
                        // is still DateTime.MinValue, as GetDoorEvents queues for a lock with no
                        // events yet, lands here too.
                        GetNewLogs(retrieval.LockID);
                    }
                    else
                    {
                        GetSingleLockEvents(retrieval.LockID, retrieval.EventTime);
                    }
                }
            }
            catch (Exception ex)
            {
                // ProcessSingleCommand catches its own errors, so an exception here comes from a
                // log retrieval. That retrieval has already been dequeued and is not queued again,
                // while items still waiting stay for the next pass.
                Logger.Error(ex);
            }
            finally
            {
                // Runs on every exit, so the busy flag is cleared even after an exception and the
                // next NeedsProcessQueue can return true.
                ProcessingCommands.Reset();
            }
        }

        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {
                // DoorID is optional and becomes null when absent. Commands that need a door pass
                // that null on to the version's method.
                string doorID = cmd.Parameters.ContainsKey("DoorID") ? (string)cmd.Parameters["DoorID"] : null;
                // Command types without a case fall through the switch and are dropped without any
                // log entry.
                switch (cmd.CommandType)
                {
                    case UCommandType.DownloadAccessLevels:
                        // The casts assume the manager stored the exact list type under that key.
                        // A wrong type or a missing key throws, which is logged below, and the
                        // command is lost.
                        AccessLevels((List<AccessLevel>)cmd.Parameters["accessLevels"]);
                        break;
                    case UCommandType.DownloadTimeSchedules:
                    case UCommandType.AddOrModifyTimeSchedules:
                        AddOrModifyTimeschedule((List<TimeSchedule>)cmd.Parameters["schedules"]);
                        break;
                    case UCommandType.ChangeReaderMode:
                        ReaderMode mode = (ReaderMode)cmd.Parameters["ReaderMode"];
                        // UNLOCKONCE is a one-time release rather than a lasting mode, so it goes
                        // to MomentaryUnlockDoor instead of ChangeReaderMode.
                        if (mode == ReaderMode.UNLOCKONCE)
                            MomentaryUnlockDoor(doorID);
                        else
                            ChangeReaderMode(doorID, mode);
                        break;
                    case UCommandType.SetOptionValue:
                        ProcessSetDataCommand(cmd);
                        break;
                    case UCommandType.SyncDoor:
                        SyncDoor(doorID);
                        break;
                    case UCommandType.ConfirmDoor:
                        ConfirmDoor(doorID);
                        break;
                    case UCommandType.RemoveDoor:
                        RemoveDoor(doorID);
                        break;
                    case UCommandType.DownloadCredentials:
                    case UCommandType.AddOrModifyCredentials:
                        // The flag is true only for DownloadCredentials, which tells the version
                        // it is a full download rather than an incremental change.
                        AddOrModifyUsers((List<Personnel>)cmd.Parameters["credentials"], cmd.CommandType == UCommandType.DownloadCredentials);
                        break;
                    case UCommandType.RemoveCredentials:
                        RemoveUser((List<Personnel>)cmd.Parameters["credentials"]);
                        break;
                    case UCommandType.AddOrModifySubtractiveSchedules:
                        AddOrModifySubtractiveSchedules((List<SubtractiveSchedule>)cmd.Parameters["subtractiveSchedules"]);
                        break;
                    case UCommandType.AssaDsrSetUnlockSchedule:
                        UpdateDoorSchedule((List<DsrDoorSchedule>)cmd.Parameters["scheduleMap"]);
                        break;
                    case UCommandType.AssaDsrRefreshSchedule:
                        RefreshDoorSchedule();
                        break;
                }
            }
            catch (Exception ex)
            {
                // Logs and swallows the error, so the pass moves on to the next queued command.
                Logger.Error(ex);
            }
        }

        /// <summary>The router id of an IS2000 entity: a fixed group per kind, then the entity's hex number.</summary>
        internal string GetAssaAbloyID(string s, AssaAbloyIDType idType)
        {
            // s is lowercased and used as given, with no padding or length check. For example,
            // User with "1A2B" gives "00000000-0000-0001-0000-1a2b", and Schedule with "0F" gives
            // "00000000-0000-0006-0000-0f". A null s throws for every listed kind.
            switch (idType)
            {
                case AssaAbloyIDType.User: return string.Format("00000000-0000-0001-0000-{0}", s.ToLower());
                case AssaAbloyIDType.AuthorityLevel: return string.Format("00000000-0000-0002-{0}", s.ToLower());
                case AssaAbloyIDType.VipAuthorityLevel: return string.Format("00000000-0000-1002-{0}", s.ToLower());
                case AssaAbloyIDType.DoubleTapLevel: return string.Format("00000000-0000-2002-{0}", s.ToLower());
                case AssaAbloyIDType.DoubleTapVipAuthorityLevel: return string.Format("00000000-0000-3002-{0}", s.ToLower());
                case AssaAbloyIDType.DayPeriod: return string.Format("00000000-0000-0003-{0}", s.ToLower());
                // Appends the first 12 hex digits of a new Guid, so two calls with the same
                // holiday number return different ids.
                case AssaAbloyIDType.Holiday: return string.Format("00000000-0000-0004-{0}-{1}", s.ToLower(), Guid.NewGuid().ToString("N").Substring(0, 12));
                case AssaAbloyIDType.HolidayGroup: return string.Format("00000000-0000-0005-{0}", s.ToLower());
                case AssaAbloyIDType.Schedule: return string.Format("00000000-0000-0006-0000-{0}", s.ToLower());
                case AssaAbloyIDType.AccessPointMode: return string.Format("00000000-0000-0007-0000-{0}", s.ToLower());
                case AssaAbloyIDType.ReaderMode: return string.Format("00000000-0000-0007-0001-{0}", s.ToLower());
            }
            return s;
        }

        /// <summary>
        /// The router user of one credential: the credential id in the first part, the card number (12 hex digits) in the
        /// fifth (ProcessLogEntry reads them back from a log's userId).
        /// </summary>
        internal string GetAssaCredentialID(int credentialId, string cardHex)
        {
            // x8 writes the credential id as 8 lowercase hex digits. For example, 255 with
            // "00A1B2C3D4E5" gives "000000ff-0000-0001-0000-00a1b2c3d4e5", and -1 gives
            // "ffffffff". The card hex is not padded here, so the caller supplies all 12 digits.
            return string.Format("{0:x8}-0000-0001-0000-{1}", credentialId, cardHex.ToLower());
        }

        /// <summary>Local end point of the router connections: any local address.</summary>
        protected IPEndPoint BindIPEndpointCallback(ServicePoint servicePoint, IPEndPoint remoteEndPoint, int retryCount)
        {
            // Fits ServicePoint.BindIPEndPointDelegate. Port 0 lets the system pick a free port,
            // and the wildcard address follows the remote family, so an IPv6 router is reached
            // from IPv6Any.
            return new IPEndPoint(remoteEndPoint.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6 ? IPAddress.IPv6Any : IPAddress.Any, 0);
        }

        /// <summary>Queues a log retrieval for every known lock, from its last event on.</summary>
        protected void GetDoorEvents()
        {
            // Only queues the retrievals; ProcessQueues runs them later. A lock whose
            // LastEventTime is DateTime.MinValue goes the GetNewLogs way.
            foreach (DSRLockInfo info in DSRLocks.Values)
            {
                QueuedEventRetrieve.Enqueue(new EventRetrieval() { LockID = info.LockId, EventTime = info.LastEventTime });
            }
        }

        /// <summary>IS2000 event code of a router log code: reader access and door contact events (others are not reported).</summary>
        internal static string EventCodeOf(AssaLogCode code)
        {
            // Prefixes are tested before the switch, so every ACCESS_GRANTED variant, such as
            // ACCESS_GRANTED_REMOTEUNLOCK, maps to RO001. Every ACCESS_DENIED variant, such as
            // ACCESS_DENIED_SCHEDULE, maps to RO009.
            string name = code.ToString();
            if (name.StartsWith("ACCESS_GRANTED")) return "RO001";
            if (name.StartsWith("ACCESS_DENIED")) return "RO009";
            switch (code)
            {
                case AssaLogCode.DOOR_HELD: return "IO008";
                case AssaLogCode.DOOR_FORCED: return "IO009";
                case AssaLogCode.DOOR_CLOSE: return "IO011";
                case AssaLogCode.DOOR_OPEN: return "IO012";
            }
            // A null result tells ProcessDsrLogEntries to skip the entry.
            return null;
        }

        /// <summary>
        /// Raises the IS2000 events of a lock's processed log entries (oldest first), then the lock's newest event time
        /// (UpdateLockLastEventTime), which the driver stores.
        /// </summary>
        protected void ProcessDsrLogEntries(string lockId, List<DsrLogEntry> entries)
        {
            DSRLockInfo info;
            // An empty list or an unknown lock raises nothing, not even UpdateLockLastEventTime.
            if (entries.Count == 0 || !DSRLocks.TryGetValue(lockId, out info)) return;
            // A lock without an address reports as sub-controller 0.
            uint sub = info.SubcontrollerAddress ?? 0;
            // Sorted oldest first so events reach the driver in time order. OrderBy is stable, so
            // entries with equal times keep their incoming order.
            foreach (DsrLogEntry entry in entries.OrderBy(e => e.EventTime))
            {
                string code = entry.EventCode.HasValue ? EventCodeOf(entry.EventCode.Value) : null;
                // The newest time advances for every entry, including those with no IS2000 code,
                // so unreported entries still move it forward and it is never lowered. For
                // example, an ACCESS_GRANTED at 09:00 plus an unmapped entry at 10:00 raises one
                // event for 09:00 and leaves LastEventTime at 10:00.
                if (entry.EventTime > info.LastEventTime) info.LastEventTime = entry.EventTime;
                if (code == null) continue;
                RaiseEvent(new UEventArgs()
                {
                    ControllerID = ControllerID,
                    SubControllerID = sub,
                    // Each lock is a sub-controller with one reader, R1.
                    DeviceID = 1,
                    IPAddress = Address,
                    DeviceUnid = lockId,
                    EventCode = code,
                    EventTime = entry.EventTime,
                    CardNumber = entry.CredentialNumber,
                    CredentialID = entry.CredentialId,
                    FacilityCode = entry.FacilityCode,
                    Data2 = entry.CredentialNumber,
                    Source = EventSource.Reader
                });
            }
            // Raised once per call after the loop, even when no entry produced an event, carrying
            // the lock's newest known time.
            RaiseEvent(new UEventArgs() { ControllerID = ControllerID, SubControllerID = sub, IPAddress = Address, DeviceUnid = lockId, EventCode = "UpdateLockLastEventTime", EventTime = info.LastEventTime, Source = EventSource.SubController });
        }

        /// <summary>Holidays reach the router as subtractive schedules (AddOrModifySubtractiveSchedules).</summary>
        protected override void AddOrModifyHoliday(List<Holiday> holidays)
        {
        }

        protected override void SubcontrollerOnlineMessage(uint subcontroller)
        {
        }

        /// <summary>
        /// The version supplies these router operations. The base itself calls GetSystemTime from
        /// Connect, UnregisterCallback from Disconnect, the two log readers from ProcessQueues, and
        /// the command handlers from ProcessSingleCommand.
        /// </summary>
        internal abstract void RegisterCallback();
        internal abstract void UnregisterCallback();
        internal abstract void GetSystemTime();
        internal abstract void ParseRealtimeEvent(XElement node, string doorID);
        internal abstract void ParseRealtimeUpdate(XElement pointStatus);
        internal abstract void GetNewLogs(string lockId);
        internal abstract void GetSingleLockEvents(string lockId, DateTime lastEventTime);
        protected abstract void ClearDoorSchedule();
        protected abstract void ProcessSetDataCommand(UCommand cmd);
        protected abstract void ReloadDoorInfo(string doorId);
        protected abstract void RemoveDoor(string doorId);
        protected abstract void RemoveUser(List<AccessCredential> creds);
        protected abstract void RemoveUser(List<Personnel> personnel);
        protected abstract void AddOrModifySubtractiveSchedules(List<SubtractiveSchedule> subtractiveSchedules);
        protected abstract void RefreshDoorSchedule();
        protected abstract void UpdateDoorSchedule(List<DsrDoorSchedule> scheduleMap);
        protected abstract void SyncDoor(string doorID);
        protected abstract void ConfirmDoor(string doorID);
        protected abstract void SetPanicMode(string doorID, bool panic);
        protected abstract void GetDoorList();
        protected abstract void PopulateCredCache();
        protected abstract void GetDoorStatus(string doorID);
        protected abstract void MatchCardLookupDatabase(string doorId, string cardRaw, int numBits, out string retCardNumber, out string retFacilityCode);
        protected abstract bool AlarmEventNeedsProcessing(object alarmEntry);
        protected abstract void MomentaryUnlockDoor(string doorID);
        protected abstract void ChangeReaderMode(string doorID, ReaderMode readerMode);
        protected abstract object GetAssaAbloyFormat(string cardType);
    }
}
