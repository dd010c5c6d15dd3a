/*
 * Drives a cloud lock-management web service over HTTP for one access-control controller, turning
 * queued commands into REST calls. Connect opens a session and records the session ID, real-estate
 * ID and all-access zone ID. Every later request sends that session ID as a header, and the create
 * bodies reuse the two IDs, so Connect must succeed first. ProcessQueues drains the command queue
 * one command at a time through ProcessSingleCommand, which dispatches to the sync methods for
 * schedules, access levels, users and removals. Each sync method fetches the service's current
 * records and matches them to local records by fixed name patterns built from local IDs. It then
 * creates, updates, deletes or returns items and reports the outcome through RaiseEvent codes.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using Chilkat;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using DalleMex.iLoq.APIObjects;

namespace DalleMex.iLoq
{
    /// <summary>
    /// Holds the session state for one service account; the sync methods assume Connect has run on
    /// the same instance so that the session header value and the stored IDs are set.
    /// </summary>
    class ILoqController : UBaseWebAccessController
    {
        internal bool SSL { get; set; }
        /// <summary>
        /// Session ID from CreateSession; it is empty until Connect succeeds and is sent as the
        /// SessionID header on each later request.
        /// </summary>
        internal string AccessToken { get; set; } = string.Empty;
        /// <summary>
        /// Replaced by the constructor's endpoint; every URL is built by appending "/api/v2/..." to
        /// it, so a trailing slash here would produce a double slash.
        /// </summary>
        internal string ServerURI { get; set; } = "https://ils-us.iloq.com";
        /// <summary>
        /// Sent as the CustomerCode field when the session is created.
        /// </summary>
        internal string ServiceCode { get; set; } = string.Empty;
        /// <summary>
        /// First real estate returned by the service at connect time; it is stamped on created
        /// security accesses and time-limit titles.
        /// </summary>
        internal string RealEstateID { get; set; } = string.Empty;
        /// <summary>
        /// ID of the first zone whose Type has bit 2 set; it is attached to created persons, keys,
        /// security accesses and time titles, and stays empty if no such zone is found.
        /// </summary>
        internal string ZoneID { get; set; } = string.Empty;
        /// <summary>
        /// Lock details keyed by the lock serial number as a string; AccessLevels looks each lock
        /// up here to get its subcontroller ID for the device address.
        /// </summary>
        internal ConcurrentDictionary<string, ILoqInfo> KnownLocks = new ConcurrentDictionary<string, ILoqInfo>();

        /// <summary>
        /// Stores the identity used in every log line and event; no session is opened here, so
        /// Connect must be called before any command is processed.
        /// </summary>
        public ILoqController(uint controllerID, string endpoint, int port, int driverID)
        {
            ServerURI = endpoint;
            ControllerID = controllerID;
            Port = port;
            DriverID = driverID;
        }

        /// <summary>
        /// Runs the login sequence in a fixed order: create session, select lock group, list locks,
        /// read real estate, mark connected, read zones. Any exception before Connected is set
        /// leaves the controller disconnected and is only logged.
        /// </summary>
        public override void Connect()
        {
            try
            {
                // Create a model object (or low-level string for a
                // more dynamic approach) representing the JSON to be posted.w
                var tPostObj = new JObject
                {
                    {"ApiKey", string.Empty },
                    {"ApiSecret", string.Empty },
                    {"CustomerCode", ServiceCode },
                    {"Password", AdminPassword },
                    {"UserName", Username}
                };

                // One Http object is reused for the whole login, so the session header added below
                // applies to each following request.
                var tHttp = new Http();

                int statusCode = -1;
                // The status code is not checked here; only a non-empty body is required.
                var tResp = this.ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/CreateSession", UConstants.CONTENT_TYPE_APP_JSON, tPostObj.ToString(), out statusCode);
                // An empty response, or one without a SessionID, ends the method with Connected
                // still false.
                if (!string.IsNullOrEmpty(tResp))
                {
                    var tParsed = JObject.Parse(tResp);
                    var tResult = tParsed["SessionID"];
                    if (tResult is object)
                    {
                        // This is the session ID to use in all future communications
                        AccessToken = tResult.ToString();
                        tHttp.AddQuickHeader("SessionID", AccessToken);

                        tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/LockGroups", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                        if (!string.IsNullOrEmpty(tResp))
                        {
                            // Only the first lock group is used; an empty array makes this index
                            // throw, and the outer catch logs it before Connected is set.
                            var tParse = JArray.Parse(tResp);
                            // Select Lock group 0
                            string tGUID = tParse[0]["LockGroup_ID"].ToString();

                            var tObj = new JObject
                            {
                                { "LockGroup_ID", tGUID }
                            };

                            // The SetLockgroup reply is not checked; it is only logged as the
                            // rights string, and the lock list is fetched regardless.
                            var tResp2 = this.ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/SetLockgroup", UConstants.CONTENT_TYPE_APP_JSON, tObj.ToString(), out statusCode);
                            ConsoleLogger.Info($"Controller : [{ControllerID}]; LockGroup : [{tGUID}]; Has Rights [{tResp2}]");

                            // Reads all locks and raises a device event for each, so the host
                            // hears of the locks before the real estate and zone are known.
                            GetLockList();
                        }

                        //Get the RealEstate GUID for all future requests
                        tResp = this.ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/RealEstates", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                        if (!string.IsNullOrEmpty(tResp))
                        {
                            // As with lock groups, the first entry is taken; RealEstateID stays
                            // empty if the response is empty.
                            var tParse = JArray.Parse(tResp);
                            // Select real estate 0
                            RealEstateID = tParse[0]["RealEstate_ID"].ToString();
                        }

                       // Set before the zone lookup, so a failure while reading zones is logged by
                       // the inner catch without undoing the connection; ZoneID then stays empty.
                       Connected = true;

                        //Get the All Access Zone ID
                        tResp = this.ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Zones", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                        try
                        {
                            if (!string.IsNullOrEmpty(tResp))
                            {
                                var tParse = JsonConvert.DeserializeObject<List<ILoqZone>>(tResp);
                                // Type is treated as a bit mask and the first zone with bit 2 set
                                // is taken. Example: Type 3 (binary 11) matches, Type 1 does not.
                                var tAll = tParse.Where(z => (z.Type & 2) == 2).FirstOrDefault();
                                if (tAll != null)
                                {
                                    ZoneID = tAll.ZoneId;
                                }
                            }
                        }
                        catch (Exception tEx)
                        {
                            Logger.Error(tEx);
                        }                       
                    }
                }
            }
            catch (Exception tEx)
            {
                Logger.Error(tEx, $"Controller {ControllerID} : Connect()");
            }    
        }

        

        /// <summary>
        /// Ends the session with a fresh Http object carrying the stored token; any error is
        /// discarded, and Connected and AccessToken are left as they were.
        /// </summary>
        public override void Disconnect()
        {
            try
            {
                var tHttp = new Http();
                tHttp.AddQuickHeader("SessionId", AccessToken);
                int statusCode = -1;
                ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/KillSession", out statusCode);
            }
            catch (Exception)
            {
            }
           
        }

        /// <summary>
        /// Reports false in every case; ProcessQueues still checks queue count and connection
        /// itself.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            return false;
        }

        public override void ProcessQueues()
        {
            // The stopwatch and request GUID cover one whole pass, so the elapsed time logged at
            // the end is for all commands drained in that pass, not for a single command.
            Stopwatch timer = new Stopwatch();
            Guid requestId = Guid.NewGuid();   // Use this to trace call in logs
            timer.Start();
            string tLogSuffix = string.Empty;

            // ProcessingCommands acts as a busy flag: WaitOne(1) returns true when it is already
            // set, meaning another pass is running, and this call then does nothing.
            if (_commandQueue.Count > 0 && Connected && !ProcessingCommands.WaitOne(1))
            {
                try
                {
                    ProcessingCommands.Set();
                    while (_commandQueue.Count > 0 && Connected)    // We may have been disconnected while processing commands
                    {
                        UCommand tCommand = null;

                        // A failed dequeue means the queue was emptied after the count check; the
                        // loop stops rather than spinning.
                        if (!_commandQueue.TryDequeue(out tCommand))
                        {
                            break;
                        }

                        Logger.Info($"Controller {ControllerID} - Command Dequeued - CommandQueue Count : {_commandQueue.Count} - GUID : {requestId}");

                        // Holds the type of the last dequeued command; it stays empty when no
                        // command was taken, which suppresses the timing log below.
                        tLogSuffix = $"{tCommand.CommandType.ToString()}";
                        Logger.Info($"Controller {ControllerID} - {tLogSuffix} - GUID : {requestId}");

                        // ProcessSingleCommand catches its own errors, so one failing command does
                        // not stop the rest of the queue.
                        ProcessSingleCommand(tCommand);
                    }
                }
                catch (Exception tEx)
                {
                    Logger.Error(tEx, $"Controller : {ControllerID} - ProcessQueues()\n");
                }
                finally
                {
                    // Cleared in finally so that an exception cannot leave the busy flag set and
                    // block every later pass.
                    ProcessingCommands.Reset();

                    timer.Stop();
                    if (tLogSuffix != string.Empty)
                    {
                        Logger.Debug($"Controller {ControllerID} - {tLogSuffix?.ToString()} - Elapsed Time:{timer.ElapsedMilliseconds} - GUID : {requestId}");
                    }
                }
            }
        }

        /// <summary>
        /// Lists every lock on the service and raises one SE099 device event per lock; ControllerID
        /// and DeviceUnid let the host match the event to its device record. Nothing is raised
        /// unless the request returns status 200 with a body.
        /// </summary>
        protected void GetLockList()
        {
            try
            {
                var tHttp = new Http();
                // Uses its own Http object, so AccessToken must already be set when this is
                // called.
                tHttp.AddQuickHeader("SessionID", AccessToken);

                //Get all locks
                int statusCode = -1;
                var tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Locks", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    var tResult = JArray.Parse(tResp);
                    foreach (var tLock in tResult)
                    {
                        var tSerialNumber = tLock["SerialNumber"].ToString();
                        var tLocationCode = tLock["LocationCode"].ToString(); //This is the APID
                        var tHardwareVersion = tLock["HwVersion"].ToString();
                        // Kept at 0, so every lock is reported as belonging to the controller
                        // itself rather than to a subcontroller.
                        uint tSubController = 0;

                        UEventArgs tArgs = new UEventArgs
                        {
                            EventCode = "SE099",
                            ControllerID = ControllerID, //Used to correlate devices
                            SubControllerID = tSubController, //0 for controller, controllerID for subcontroller
                            DeviceUnid = tSerialNumber, //Correlates to the device
                        };
                        // LocationCode goes out as the description and HwVersion as the hardware
                        // version. A lock missing SerialNumber, LocationCode or HwVersion gives a
                        // null token whose ToString throws, which ends the loop for the remaining
                        // locks.
                        tArgs.ExtraData.Add("description", tLocationCode);
                        tArgs.ExtraData.Add("HardwareVersion", tHardwareVersion);

                        RaiseEvent(tArgs);
                    }
                }
           }
            catch (Exception tEx)
            {
                Logger.Error(tEx, $"Controller {ControllerID} : GetLockList()");
            }
        }

        /// <summary>
        /// Unpacks the command's Parameters by a fixed key and type for each command type and calls
        /// the matching sync method. A missing key or a value of another type throws, and the catch
        /// logs it with the command type so the queue carries on.
        /// </summary>
        protected override void ProcessSingleCommand(UCommand cmd)
        {
            try
            {
                switch (cmd.CommandType)
                {
                    case UCommandType.SetAccessConfiguration:
                        var doorAccess = (List<AccessPoint>)cmd.Parameters["doorConfig"];
                        var tInput = (List<Input>)cmd.Parameters["inputs"];
                        var tOutput = (List<Output>)cmd.Parameters["outputs"];
                        var tReader = (List<Reader>)cmd.Parameters["readers"];
                        var subControllerDoorConfig = (List<SubController>)cmd.Parameters["subControllers"];
                        break;
                    case UCommandType.UpdateTimeSchedule:
                    // Incremental and full schedule updates take the same path;
                    // AddOrModifyTimeschedule compares against the service's full list either way.
                    case UCommandType.UpdateTimeScheduleFull:
                        var tschedules = (List<TimeSchedule>)cmd.Parameters["schedules"];
                        AddOrModifyTimeschedule(tschedules);
                        break;
                    case UCommandType.UpdateHoliday:
                        var tholidays = (List<Holiday>)cmd.Parameters["holidays"];
                        AddOrModifyHoliday(tholidays);
                        break;
                    // The flag passed on decides whether AddOrModifyUsers raises its completion
                    // event; only the full download reports SE062 or SE063.
                    case UCommandType.UpdateUser:
                        var tUser = (List<Personnel>)cmd.Parameters["users"];
                        AddOrModifyUsers(tUser, false);
                        break;
                    case UCommandType.UpdateUserFull:
                        var tUserFull = (List<Personnel>)cmd.Parameters["users"];
                        AddOrModifyUsers(tUserFull, true);
                        break;
                    case UCommandType.UpdateAccessLevel:
                        // Uses as rather than a cast, so a value of another type arrives as null
                        // instead of throwing here.
                        var tLocalAccessLevel = cmd.Parameters["accessLevels"] as List<AccessLevel>;
                        AccessLevels(tLocalAccessLevel);
                        break;
                    case UCommandType.UpdateCardFormat:
                        var tCardFormats = (List<CardFormat>)cmd.Parameters["cardFormats"];
                        break;
                    // Removals read their list under the key personnel, not users.
                    case UCommandType.RemoveUser:
                        var tObs = (List<Personnel>)cmd.Parameters["personnel"];
                        RemoveUser(tObs);
                        break;
                    // The remaining command types are accepted and ignored without logging.
                    case UCommandType.UpdateFloorLevel:
                        break;
                    case UCommandType.RemoveObsoleteFloorLevel:
                        break;
                    case UCommandType.UpdateTask:
                        break;
                    case UCommandType.CreateTimeCode:
                        break;
                    case UCommandType.RemoveObsoleteTimeCode:
                        break;
                    case UCommandType.SetManualOperation:
                        break;
                    case UCommandType.SetDayMode:
                        break;
                    case UCommandType.SetGeneralSetting:
                        break;
                    default:
                        break;
                }
            }
            catch (Exception tEx)
            {

                Logger.Error(tEx, $"Controller {ControllerID} : ProcessSingleCommand() - Command:{cmd.CommandType}");
            }
        }

        /// <summary>
        /// Ensures every local access level has a matching security access on the service, found by
        /// ExtDescription access_level_{id}, then works out for each lock which security accesses
        /// and time-limit titles apply. Reports SE068, or SE069 if anything throws; the event is
        /// raised in both cases.
        /// </summary>
        protected override void AccessLevels(List<AccessLevel> acls)
        {
            UEventArgs tArgs = new UEventArgs
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = EventSource.Controller,
                EventCode = "SE068",
            };

            try
            {
                var tHttp = new Http();
                var tLocalSecAccesses = new List<ILoqSecurityAccess>();
                var tLocalLocks = new List<ILoqLockInfo>();
                var tObsoleteAccess = new List<string>();
                // Per-lock security accesses keyed by lock ID; Dictionary.Add throws on a repeated
                // lock ID, which ends the method with SE069.
                var tLockSecurityAccess = new Dictionary<string, List<ILoqSecurityAccess>>();

                tHttp.AddQuickHeader("SessionID", AccessToken);

                int statusCode = -1;
                string tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/SecurityAccesses", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    // If this request fails the list stays empty, so every access level is treated
                    // as missing and created again.
                    tLocalSecAccesses = JsonConvert.DeserializeObject<List<ILoqSecurityAccess>>(tResp);
                }

                //For each lock, create a list of security accesses
                tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Locks", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                // If the lock listing fails, the list stays empty and both lock loops do nothing.
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    tLocalLocks = JsonConvert.DeserializeObject<List<ILoqLockInfo>>(tResp);
                }
                foreach (var tLock in tLocalLocks)
                {
                    // For each lock the reply is an object whose SecurityAccesses array is stored;
                    // locks answering with any status other than 200 are left out of the
                    // dictionary.
                    tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Locks/{tLock.FLockId}/SecurityAccesses?mode=1", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                    if (statusCode == 200)
                    {
                        var tLinq = (JObject.Parse(tResp)["SecurityAccesses"] as JArray).ToObject<List<ILoqSecurityAccess>>();
                        tLockSecurityAccess.Add(tLock.FLockId, tLinq);
                    }
                    
                }

                // Every existing security access starts out as obsolete, and each one matched by
                // an access level is struck off; what remains are accesses that no level refers
                // to.
                tObsoleteAccess.AddRange(tLocalSecAccesses.Select(z => z.SecurityAccessId));

                foreach (var tAcl in acls)
                {
                    //Loking for the security access by the description
                    var tSecAccess = tLocalSecAccesses.Where(z => z.ExtDescription.Equals($"access_level_{tAcl.AccessLevelID}")).FirstOrDefault();
                    if (tSecAccess == null)
                    {
                        //If you can't find it, create it
                        var tPostObj = new JObject
                        {

                            {"AccessMode", 0 },
                            {"DefaultAccess", 0 },
                            {"Ext", 1 },
                            {"Description", $"DraroNex ACL {tAcl.AccessLevelID}" },
                            {"ExtDescription", $"access_level_{tAcl.AccessLevelID}" },
                            {"Name", $"DraroNex ACL {tAcl.AccessLevelID}" },
                            {"ParentSecurityAccess_ID", null },
                            {"RealEstate_ID", RealEstateID },
                            {"SecurityAccess_ID", Guid.NewGuid().ToString() },
                            {"Status", 0 },
                            {"Type", 1 },
                            {"VersionNr", 0 },
                            {"Zone_ID", ZoneID }
                        };
                        var tSecObj = new JObject {
                            {"SecurityAccess", tPostObj }
                        };

                        var tResp2 = ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/SecurityAccesses", UConstants.CONTENT_TYPE_APP_JSON, tSecObj.ToString(), out statusCode);
                        // Only a 200 reply adds the new access to the local list; a failed or
                        // unparsable reply leaves it out, so the lock pass below will not link
                        // that level to any lock.
                        if (statusCode == 200)
                        {
                            //Add the created security access to the local list
                            try
                            {
                                var tJsonObj = JObject.Parse(tResp2);
                                tLocalSecAccesses.Add(tJsonObj["SecurityAccess"].ToObject<ILoqSecurityAccess>());

                            }
                            catch
                            {

                            }
                        }
                       
                    }
                    else
                    {
                        //Remove id from obsolete list
                        tObsoleteAccess.Remove(tSecAccess.SecurityAccessId);
                    }
                }

                //For every lock, update the time restrictions and make sure all access levels are correct
                foreach (var tLock in tLocalLocks)
                {
                    //Get the reader device address on each controller - Doesn't take into account multi-credential reader
                    ILoqInfo tInfo;
                    // The lock's serial number, as a string, is the key into KnownLocks.
                    KnownLocks.TryGetValue(tLock.SerialNumber.ToString(), out tInfo);
                    // Builds the reader address that access levels use to name doors. Example:
                    // DriverID 5, ControllerID 12 and subcontroller 3 give 5.12.3.R1; only reader
                    // R1 is considered.
                    string tDevAddress = $"{DriverID}.{ControllerID}.{tInfo.SubcontrollerID}.R1";

                    // For every access level, get the ILoQ security access for the lock and the time limits
                    var tAccessLevels = acls.Where(z => z.TimeAndDoors.Any(y => y.Value.Equals(tDevAddress)));

                    var tSecIds = new List<string>();
                    var tTimeIds = new List<string>();
                    foreach (var tSec in tAccessLevels)
                    {
                        var tAcl = tLocalSecAccesses.FirstOrDefault(z => z.ExtDescription.Equals($"access_level_{tSec.AccessLevelID}"));
                        //Is There a security access that exists that needs to be added for the lock
                        if (tAcl != null)
                        {
                            tSecIds.Add(tAcl.SecurityAccessId);
                        }

                        //Is there a time limit associated with the sec access that needs to be added for this lock?'
                        tTimeIds.AddRange(tSec.TimeAndDoors.Where(z => z.Value.Equals(tDevAddress)).Select(b => b.Key).Select(x => $"time_schedule_{x}"));
                    }

                    // Body listing the lock's security access IDs and time-limit title IDs, with
                    // LockRespectsAllTimeLimits set to false.
                    var tHttpContent = new JObject
                        {
                            { "LockRespectsAllTimeLimits", false },
                            { "SecurityAccessIds", JArray.FromObject(tSecIds) },
                            { "TimeLimitTitleIds", JArray.FromObject(tTimeIds) }
                        };
                    Console.WriteLine(tHttpContent.ToString());
                }
            }
            catch (Exception tEx)
            {
                Logger.Error(tEx, $"Controller [{ControllerID}] - AccessLevels()");
                // Any exception switches the event to the failure code; the event is still raised
                // below.
                tArgs.EventCode = "SE069";
            }

            RaiseEvent(tArgs);
        }

        /// <summary>
        /// Holiday updates dispatched here have no effect on the service.
        /// </summary>
        protected override void AddOrModifyHoliday(List<Holiday> holidays)
        {
           
        }

        /// <summary>
        /// Brings the service's time-limit titles in line with the given schedules, matched by the
        /// name "draronex_time_schedule_{id}". Titles that were not touched are deleted when the
        /// service allows it. Raises SE064, or SE065 on any failure.
        /// </summary>
        protected override void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules)
        {
            UEventArgs tArgs = new UEventArgs
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = EventSource.Controller,
                EventCode = "SE064",
            };
            try
            {
                var tHttp = new Http();
                tHttp.AddQuickHeader("SessionID", AccessToken);
                int statusCode = -1;
                // Starts empty so that a failed listing treats every schedule as new and leaves
                // nothing on the obsolete list.
                var tLocaltimeTitles = new List<ILoqTimeTitle>();
                var tObsoleteTimeTitles = new List<string>();
                string tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/TimeLimitTitles", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    tLocaltimeTitles = JsonConvert.DeserializeObject<List<ILoqTimeTitle>>(tResp);
                }
                // Every title on the service, whatever its name, starts as a deletion candidate;
                // only titles matched and written below are struck off.
                tObsoleteTimeTitles.AddRange(tLocaltimeTitles.Select(z => z.TimeLimitTitleId));
              
                foreach (var ts in timeSchedules)
                {
                    // Matching is by exact name, so a title renamed on the service is not found
                    // and a new one is created.
                    var tCurTimeSched = tLocaltimeTitles.FirstOrDefault(z => z.Name.Equals($"draronex_time_schedule_{ts.ScheduleID}"));
                  
                    // Invalid schedules are skipped entirely, so a title matching one stays on the
                    // obsolete list and may be deleted below.
                    if (ts.IsValidSchedule())
                    {
                        var tLocalIntervals = new List<ILoqTimeInterval>();
                        var tCurIntervals = new List<ILoqTimeInterval>();
                        var tNewGuid = Guid.NewGuid().ToString();
                        bool isNew = false;

                        // A new title gets a fresh GUID here because its intervals need that ID as
                        // their TimeLimitTitleId before the POST.
                        if (tCurTimeSched == null)
                        {
                            tCurTimeSched = new ILoqTimeTitle
                            {
                                TimeLimitTitleId = tNewGuid,
                            };
                            isNew = true;
                        }
                        else
                        {
                            // For an existing title the current intervals are read so they can be
                            // reused by position and keep their IDs.
                            tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/TimeLimitTitles/{tCurTimeSched.TimeLimitTitleId}/TimeLimitData", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                            if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                            {
                                tCurIntervals.AddRange(JsonConvert.DeserializeObject<List<ILoqTimeInterval>> (tResp));
                            }
                        }

                        tCurTimeSched.Description = ts.Description;
                        tCurTimeSched.Name = $"draronex_time_schedule_{ts.ScheduleID}";
                        tCurTimeSched.RealEstateId = RealEstateID;
                        tCurTimeSched.ZoneId = ZoneID;
                        tCurTimeSched.OptionMask = 0x2;

                        // x indexes the existing intervals: the n-th local interval overwrites the
                        // n-th existing one, and extra local intervals get new IDs. Existing
                        // intervals beyond the local count are not sent.
                        var x = 0;
                        foreach (var tinterval in ts.Intervals)
                        {
                            //ILoQ has different times assigned for each day of week but the same times for blocks of days
                            var weekdaymask = 0;
                            // Monday is bit 0 through Sunday bit 6. Example: Monday, Wednesday and
                            // Friday give 0x1 + 0x4 + 0x10 = 0x15.
                            if (tinterval.Monday) weekdaymask += 0x1;
                            if (tinterval.Tuesday) weekdaymask += 0x2;
                            if (tinterval.Wedensday) weekdaymask += 0x4;
                            if (tinterval.Thursday) weekdaymask += 0x8;
                            if (tinterval.Friday) weekdaymask += 0x10;
                            if (tinterval.Saturday) weekdaymask += 0x20;
                            if (tinterval.Sunday) weekdaymask += 0x40;

                            ILoqTimeInterval li = null;
                            if(tCurIntervals.Count > x)
                            {
                                li = tCurIntervals[x];
                            }
                            else
                            {
                                li = new ILoqTimeInterval
                                {
                                    TimeLimitTitleId = tCurTimeSched.TimeLimitTitleId,
                                    TimeLimitDataId = Guid.NewGuid().ToString()
                                };
                            }
                            // x advances even for intervals that are skipped later, so a skipped
                            // interval still uses up the existing interval at its position.
                            x++;

                            //Time needs to be in 15 increments
                            var tMinutes = tinterval.StartTime % 100;
                            var nMinutes = tMinutes / 15 * 15;

                            var tRemMinute = tinterval.StopTime % 100; ;
                            var oMinute = tRemMinute / 15 * 15;

                            // Formats each time as HH:MM with two digits per part. Example: 937
                            // becomes 09:30, and StopTime 1759 becomes 17:45.
                            li.StartTime = $"{tinterval.StartTime/100:D2}:{nMinutes:D2}";
                            li.EndTime = $"{tinterval.StopTime / 100:D2}:{oMinute:D2}";
                            li.WeekDayMask = weekdaymask;

                            //Only add if day is set, and start/end times are different
                            if ((weekdaymask != 0) && (tinterval.StartTime != tinterval.StopTime))
                            {
                                // The check uses the unrounded times, so 900 to 910 is kept even
                                // though both ends round to 09:00.
                                tLocalIntervals.Add(li);
                            }
                        }

                        // The POST or PUT body carries the title together with its full interval
                        // list.
                        var tObject = new JObject
                        {
                            {"TimeLimitData", JArray.FromObject(tLocalIntervals)},
                            {"TimeLimitTitle", JObject.FromObject(tCurTimeSched)}
                        };

                        if (isNew)
                        {
                             tResp = ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/TimeLimitTitles", UConstants.CONTENT_TYPE_APP_JSON, tObject.ToString(), out statusCode);
                        }
                        else
                        {
                             tResp = ChilkatHttpPut(tHttp, $"{ServerURI}/api/v2/TimeLimitTitles", UConstants.CONTENT_TYPE_APP_JSON, tObject.ToString(), out statusCode);
                        }
                        
                        // Struck off the obsolete list whether or not the write succeeded, so a
                        // failed update never leads to deletion of its title.
                        tObsoleteTimeTitles.Remove(tCurTimeSched.TimeLimitTitleId);
                        // Success is a 204 reply for both POST and PUT; any other status marks the
                        // event as failed, but the loop goes on with the next schedule.
                        if (statusCode != 204)
                        {
                            tArgs.EventCode = "SE065";
                        }
                    }
                }

                //Delete Obsolete Schedules 
                foreach(var obs in tObsoleteTimeTitles)
                {
                    // The service is asked first whether the title can be deleted, and a reply of
                    // 0 means it can. A non-numeric reply makes int.Parse throw, which ends the
                    // cleanup and reports SE065.
                    tResp = this.ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/TimeLimitTitles/{obs}/CanDelete", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                    if(int.Parse(tResp) == 0)
                    {
                        this.ChilkatHttpDelete(tHttp, $"{ServerURI}/api/v2/TimeLimitTitles/{obs}", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                    }
                }
            }
            catch (Exception tEx)
            {
                Logger.Error(tEx, $"Controller [{ControllerID}] - AddOrModifyTimeschedule()");
                tArgs.EventCode = "SE065";
            }

            RaiseEvent(tArgs);
        }

        protected override void AddOrModifyUsers(List<Personnel> user, bool isFullDownload)
        {
            // Starts as SE062; it is raised only for a full download, as SE063 if an exception
            // occurred.
            UEventArgs tArgs = new UEventArgs
            {
                ControllerID = ControllerID,
                SubControllerID = 0,
                Source = EventSource.Controller,
                EventCode = "SE062",
            };

            try
            {
                var tHttp = new Http();
                tHttp.AddQuickHeader("SessionID", AccessToken);
                int statusCode = -1;

                List<ILoqPerson> tLocalPersons = null;
                // Only keys that pass the filter below are kept, so keys of other types or with
                // State 2 and above are never matched.
                List<ILoqKey> tLocalKeys = new List<ILoqKey>();
                List<ILoqSecurityAccess> tLocalSecAccess = null;

                //Get local users
                var tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Persons", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    tLocalPersons = JsonConvert.DeserializeObject<List<ILoqPerson>>(tResp);
                }
                
                //Get keys and specificall card based - 0110 = 6 (Type:Access|Card)
                tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Keys", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    var tObjs = JsonConvert.DeserializeObject<List<ILoqKey>>(tResp);
                    tLocalKeys.AddRange(tObjs.Where(z => z.KeyTypeMask == 6 && z.State < 2));
                }

                //Need all security accesses to determine access level for a user
                tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/SecurityAccesses", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    tLocalSecAccess = JsonConvert.DeserializeObject<List<ILoqSecurityAccess>>(tResp);
                }

                foreach (var u in user)
                {
                    // Persons are matched by ExternalPersonId personnel_record_{ID}. Example:
                    // local ID 42 matches personnel_record_42.
                    var tUser = tLocalPersons.Where(z => z.ExternalPersonId == $"personnel_record_{u.ID}").FirstOrDefault();
                    var tZoneList = new List<string> {this.ZoneID};
                    if (tUser == null)
                    {
                        // A new person gets a fresh GUID as Person_ID, and that ID owns the keys
                        // created below in the same pass.
                        tUser = new ILoqPerson
                        {
                            ExternalPersonId = $"personnel_record_{u.ID}",
                            Person_ID = Guid.NewGuid().ToString(),
                            FirstName = u.FirstName,
                            LastName = u.LastName,
                            ExternalCanEdit = true,
                            eMail = u.EmailAddress,
                            CompanyName = u.Company,
                            WorkTitle = u.Title,
                            Address = u.Address1,
                            PersonCode = u.ID.ToString()
                        };
                        var tObject = new JObject
                        {
                            {"Person", JObject.FromObject(tUser)},
                            {"ZoneIds", JArray.FromObject(tZoneList)}
                        };

                        // The reply is not read; keys created below use the locally generated
                        // Person_ID.
                        tResp = ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/Persons", UConstants.CONTENT_TYPE_APP_JSON, tObject.ToString(), out statusCode);
                    }
                    else
                    {
                        // Only name, e-mail, company, title and address are refreshed; the
                        // external ID and person code are sent as the service already has them.
                        tUser.FirstName = u.FirstName;
                        tUser.LastName = u.LastName;
                        tUser.eMail = u.EmailAddress;
                        tUser.CompanyName = u.Company;
                        tUser.WorkTitle = u.Title;
                        tUser.Address = u.Address1;

                        var tObject = new JObject
                        {
                            {"Person", JObject.FromObject(tUser)}
                        };

                        // Unlike the create body, this one carries no ZoneIds.
                        tResp = ChilkatHttpPut(tHttp, $"{ServerURI}/api/v2/Persons", UConstants.CONTENT_TYPE_APP_JSON, tObject.ToString(), out statusCode);
                    }

                    var tSecIds = new List<string>();

                    //Get the correct security ID for the ACL
                    foreach (var tAclId in u.AccessLevels)
                    {
                        var tAccessLevel = tLocalSecAccess.FirstOrDefault(z => z.ExtDescription.Equals($"access_level_{tAclId}"));
                        if (tAccessLevel != null)
                        {
                            tSecIds.Add(tAccessLevel.SecurityAccessId);
                        }
                    }

                    // Only credentials of type 3 are synced here; other types are ignored.
                    foreach (var cred in u.Credentials)
                    {
                        //HID Format is a 3
                        if (cred.CredType == 3)
                        {
                            // Keys are matched by owner and the InfoText "DraroNex CredId {id}".
                            // The State < 3 test adds nothing, because the list only holds keys
                            // with State < 2.
                            var tKey = tLocalKeys.Where(z => z.Person_ID == tUser.Person_ID && z.InfoText.Equals($"DraroNex CredId {cred.ID}") && z.State < 3).FirstOrDefault();

                            // A key is created only when none matches; no key ID is set locally,
                            // and RealEstate_ID is sent empty.
                            if (tKey == null)
                            {
                                tKey = new ILoqKey
                                {
                                    Description = $"{tUser.FirstName} {cred.CardNumber}",
                                    Person_ID = tUser.Person_ID,
                                    RealEstate_ID = string.Empty,
                                    KeyTypeMask = 0x6,
                                    InfoText = $"DraroNex CredId {cred.ID}",
                                };

                                // DateTime.MinValue marks a credential with no expiry, and
                                // ExpireDate is then left unset.
                                if (cred.ExpirationDate != DateTime.MinValue)
                                {
                                    tKey.ExpireDate = cred.ExpirationDate;
                                }

                                // The create body carries the user's security access IDs, the
                                // stored zone and an offline expiry of 1800 seconds (30 minutes).
                                var tObject = new JObject
                                {
                                    {"Key", JObject.FromObject(tKey)},
                                    {"KeyScheduler", null },
                                    {"OfflineExpirationSeconds", 1800 },
                                    {"SecurityAccessIds", JArray.FromObject(tSecIds) },
                                    { "TimeLimitSlots", null },
                                    {"ZoneIds", JArray.FromObject(new List<string>{ZoneID })}
                                };

                                var tResp2 = ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/Keys", UConstants.CONTENT_TYPE_APP_JSON, tObject.ToString(), out statusCode);
                                if (statusCode == 200)
                                {
                                    var tKeyObject = JsonConvert.DeserializeObject<ILoqKey>(tResp2);
                                }
                            }
                            else
                            {
                                // Need to get security accesses from a key
                                var tResp3 = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Keys/{tKey.FNKey_ID}/SecurityAccesses?mode=1", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                                // The key's current security accesses come back as an object whose
                                // SecurityAccesses array is reduced to IDs for comparison.
                                var tJl = ((JObject.Parse(tResp3)["SecurityAccesses"] as JArray).ToObject<List<ILoqSecurityAccess>>()).Select(z => z.SecurityAccessId).ToList();

                                // Compares as sets, ignoring order: current {A, B} against wanted
                                // {B, A} is no change, while {A} against {A, B} triggers an
                                // update.
                                if ((tJl.Count == tSecIds.Count) && (!tJl.Except(tSecIds).Any()) && (!tSecIds.Except(tJl).Any()))
                                {
                                    //No Difference - do not update
                                }
                                else
                                {
                                    var tObject = new JObject
                                    {
                                       { "KeyScheduler", null },
                                       { "OfflineExpirationSeconds", 1800 },
                                       { "SecurityAccessIds", JArray.FromObject(tSecIds) },
                                       { "TimeLimitSlots", null },
                                    };
                                    var tResp2 = ChilkatHttpPut(tHttp, $"{ServerURI}/api/v2/Keys/{tKey.FNKey_ID}/SecurityAccesses", UConstants.CONTENT_TYPE_APP_JSON, tObject.ToString(), out statusCode);
                                    // A 204 means the new accesses were stored; only then is an
                                    // empty POST sent to the key's Order endpoint.
                                    if (statusCode == 204)
                                    {
                                        //Force an update
                                        ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/Keys/{tKey.FNKey_ID}/Order", UConstants.CONTENT_TYPE_APP_JSON, string.Empty, out statusCode);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch(Exception tEx)
            {
                Logger.Error(tEx);
                tArgs.EventCode = "SE063";
            }
            // Incremental updates raise no event, even on failure; the error is only logged.
            if (isFullDownload)
            {
                RaiseEvent(tArgs);
            }

        }


        /// <summary>
        /// Deletes or returns every key tied to the given users' credentials, matched by the same
        /// InfoText pattern with the credential ID that AddOrModifyUsers writes. No event is
        /// raised; errors are only logged.
        /// </summary>
        protected void RemoveUser(List<Personnel> users)
        {
            try
            {
                var tHttp = new Http();
                tHttp.AddQuickHeader("SessionID", AccessToken);
                int statusCode = -1;

                List<ILoqKey> tLocalKeys = null;

                //Get local users
                var tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Persons", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    JsonConvert.DeserializeObject<List<ILoqPerson>>(tResp);
                }

                //Get keys and specificall card based - 0110 = 6 (Type:Access|Card)
                tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Keys", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                // Unlike AddOrModifyUsers, all keys are kept whatever their type; the match below
                // filters by InfoText and State only.
                if (!string.IsNullOrEmpty(tResp) && statusCode == 200)
                {
                    tLocalKeys = JsonConvert.DeserializeObject<List<ILoqKey>>(tResp);
                }

                foreach(var user in users)
                {
                    // Credentials of every type are handled here, not only type 3.
                    foreach (var cred in user.Credentials)
                    {
                        var infotext = $"DraroNex CredId {cred.ID}";

                        // The comparison ignores case, and a null InfoText is treated as empty so
                        // it never matches. Keys with State 3 or higher are skipped.
                        var tUnknownKeys = tLocalKeys.Where(z => (z.InfoText ?? "").Equals(infotext, StringComparison.CurrentCultureIgnoreCase) && z.State < 3);

                        foreach (var tKey in tUnknownKeys)
                        {
                            //Delete or return the key
                            tResp = ChilkatHttpGet(tHttp, $"{ServerURI}/api/v2/Keys/{tKey.FNKey_ID}/CanDelete", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                            // The CanDelete reply is read as a number: 0 deletes the key, 2 or 3
                            // returns it with an empty POST, and any other value leaves it
                            // unchanged.
                            var delete = Convert.ToInt32(tResp);
                            if (delete == 0)
                            {
                                ChilkatHttpDelete(tHttp, $"{ServerURI}/api/v2/Keys/{tKey.FNKey_ID}", UConstants.CONTENT_TYPE_APP_JSON, out statusCode);
                            }
                            else if (delete == 2 || delete == 3) 
                            {
                                ChilkatHttpPostJson(tHttp, $"{ServerURI}/api/v2/Keys/{tKey.FNKey_ID}/Return", UConstants.CONTENT_TYPE_APP_JSON, string.Empty, out statusCode);
                            }
                        }
                    }
                }
            }
            catch (Exception tEx)
            {
                Logger.Error(tEx);
            }
        }

        /// <summary>
        /// Subcontroller online messages need no action for this controller.
        /// </summary>
        protected override void SubcontrollerOnlineMessage(uint subcontroller)
        {
            return;
        }

        /// <summary>
        /// Input masking requests are accepted and ignored.
        /// </summary>
        protected override void InputMasking(Input input, bool masking)
        {
           
        }

        /// <summary>
        /// Door contact masking requests are accepted and ignored.
        /// </summary>
        protected override void MaskDoorContact(int doorID, DoorMaskType maskType)
        {
           
        }
    }
}
