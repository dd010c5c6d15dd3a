/*
 * Drives a door service router through two SOAP clients: AccessControlClient for users,
 * authorizations, schedules, day periods, day exceptions and access point modes, and
 * ManagementClient for status, callback registration and the access point list. The DSRController
 * overrides turn the driver's users, access levels, time schedules, holidays, door groups and
 * reader modes into XML entities. Most writes first fetch the router's current ids so that
 * AddOrModify can choose between an add and a modify operation. Results go back to the rest of the
 * system as ISMessage events built by RaiseEvent, with one pipe-separated line from EventLine per
 * event. GetSystemStatus is the heartbeat: after an offline spell, the first successful status
 * call marks the router connected, registers the callback and reloads the door list, which fills
 * the LockIDs that GetAuditTrail walks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml.Linq;
using IS2000Common;
using IS2000Common.AccessControl;
using IS2000Common.Enums;

namespace ISAssaAbloy
{
    /// <summary>
    /// A door service router with the version 8 AccessControl interface (/dsr/AccessControl) and the Management
    /// interface (/dsr/Management). Router users are credentials (id from the card number), access levels are
    /// authorizations per level and time schedule (a normal and a VIP one), time schedules are schedules of day
    /// periods, holidays are day exception groups, door schedules and reader modes are access point modes.
    /// </summary>
    public class DSR8Controller : DSRController
    {
        /// <summary>
        /// Carries every entity read and write (get…Ids, find…s, add/modify/remove…) and the door
        /// commands lock, unlock, pulseOpen and deviceSpecificCommand.
        /// </summary>
        internal DsrSoapClient AccessControlClient { get; }
        /// <summary>
        /// Carries status, callback registration and unregistration, and listing, confirming,
        /// removing and querying access points.
        /// </summary>
        internal DsrSoapClient ManagementClient { get; }
        /// <summary>
        /// Host used in the callback URI. When it is null or empty, CallbackUri uses the first IPv4
        /// address of this machine instead.
        /// </summary>
        internal string CallbackUrl { get; set; }

        public DSR8Controller(uint controllerID, string ipAddress, int port, int callbackPort, bool ssl, bool wsSecurity, string callbackUrl)
        {
            ControllerID = controllerID;
            Address = ipAddress;
            Port = port;
            CallbackPort = callbackPort;
            SSL = ssl;
            CallbackUrl = callbackUrl;
            string baseUrl = (ssl ? "https://" : "http://") + ipAddress + ":" + port.ToString();
            // Username and Password are passed as lambdas, so each call reads their current values
            // and changing the credentials later needs no new client. This client gets twice the
            // MAX_SERVICE_TIME_MINUTES value that the management client gets.
            AccessControlClient = new DsrSoapClient(baseUrl + DSR_SERVICE_ACCESSCONTROL, "AccessControlInterface", wsSecurity, () => Username, () => Password, MAX_SERVICE_TIME_MINUTES * 2);
            ManagementClient = new DsrSoapClient(baseUrl + DSR_SERVICE_MANAGEMENT, "ManagementInterface", wsSecurity, () => Username, () => Password, MAX_SERVICE_TIME_MINUTES);
        }

        #region SOAP helpers

        /// <summary>
        /// XElement converts the value to XML text, so P("confirmed", true) gives
        /// &lt;confirmed&gt;true&lt;/confirmed&gt; and P("ordinal", 0) gives
        /// &lt;ordinal&gt;0&lt;/ordinal&gt;.
        /// </summary>
        private static XElement P(string name, object value) { return new XElement(name, value); }
        /// <summary>
        /// A new GUID on every call, so every write sends a distinct request id.
        /// </summary>
        private static XElement RequestID() { return P("requestId", Guid.NewGuid().ToString()); }
        /// <summary>
        /// Collects the text of every direct "return" child. A reply with three return elements
        /// gives three strings, and a reply with none gives an empty array.
        /// </summary>
        private static string[] Returned(XElement response) { return response.Elements("return").Select(e => e.Value).ToArray(); }
        /// <summary>
        /// The explicit string conversion of a missing element gives null, so an entity without an
        /// id child yields null rather than throwing.
        /// </summary>
        private static string IdOf(XElement entity) { return (string)entity.Element("id"); }

        private List<string> GetIds(string entity)
        {
            // The operation name is built from the entity, so GetIds("User") calls getUserIds and
            // GetIds("DayPeriod") calls getDayPeriodIds.
            return Returned(AccessControlClient.Call("get" + entity + "Ids")).ToList();
        }

        private List<XElement> Find(string entity, IEnumerable<string> ids)
        {
            List<XElement> found = new List<XElement>();
            // The ids are copied to an array once, so Skip and Take page over a fixed list.
            string[] all = ids.ToArray();
            // Asked for in pages of TAKE ids.
            for (int i = 0; i < all.Length; i += TAKE)
            {
                // With 120 ids and a TAKE of 50, three findAuthorizations calls go out carrying
                // 50, 50 and 20 ids. The return elements of each reply are appended in order. With
                // no ids nothing is called and the list comes back empty.
                found.AddRange(AccessControlClient.Call("find" + entity + "s", all.Skip(i).Take(TAKE).Select(id => P("id", id)).ToArray()).Elements("return"));
            }
            return found;
        }

        private void AddOrModify(string entity, XElement item, ICollection<string> existingIds)
        {
            // The operation is chosen by whether the item's id appears in the caller's list,
            // giving for example "addUser" or "modifyUser". Callers add ids to the list after a
            // write so that a repeat of the same id becomes a modify.
            string op = existingIds.Contains(IdOf(item)) ? "modify" : "add";
            AccessControlClient.Call(op + entity, item, RequestID());
        }

        private void RaiseEvent(ISCommandType type, ISPoint point, params string[] events)
        {
            // Every message carries this router's ID and address, so listeners can tell which
            // controller raised it.
            ISMessage message = new ISMessage();
            message.ControllerID = ControllerID;
            message.CommandType = type;
            message.IPAddress = Address;
            message.PointType = point;
            for (int i = 0; i < events.Length; i++)
            {
                // The lines become results "event0", "event1" and so on, in the order given. A
                // call with no lines raises a message with no results.
                message.results.Add("event" + i.ToString(), events[i]);
            }
            NewEvent(new ISMessageArgs() { message = message });
        }

        private string EventLine(string code, DateTime time, string pointType, string point, string data)
        {
            // Produces code|time|controllerID|pointType|point|data| with a trailing pipe. The time
            // uses the MMM dd, yyyy format followed by two spaces and HH:mm:ss.
            return string.Format("{0}|{1}|{2}|{3}|{4}|{5}|", code, time.ToString("MMM dd, yyyy  HH:mm:ss"), ControllerID, pointType, point, data);
        }

        private void Run(string what, Action action)
        {
            try
            {
                action();
            }
            catch (Exception ex)
            {
                // The exception is logged at ERROR with the router address and the label, and it
                // is not rethrown, so the method that called Run returns normally.
                Logger.Instance.LogException(ISLoggingLevel.ERROR, Address, what, ex);
            }
        }

        #endregion SOAP helpers

        #region Callback and status

        private string CallbackUri()
        {
            string host = CallbackUrl;
            if (string.IsNullOrEmpty(host))
            {
                // First throws when the machine has no IPv4 address. In RegisterCallback, Run
                // catches and logs that exception.
                host = Dns.GetHostEntry(Dns.GetHostName()).AddressList.First(ip => ip.AddressFamily == AddressFamily.InterNetwork).ToString();
            }
            return string.Format("http://{0}:{1}", host, CallbackPort);
        }

        protected override void RegisterCallback()
        {
            // Inside Run, so a failed registration is logged and does not reach GetSystemStatus,
            // which calls this method.
            Run("RegisterCallback", () => ManagementClient.Call("registerCallback", P("callbackUri", CallbackUri())));
        }

        protected override void UnregisterCallback()
        {
            // Not wrapped in Run, so any exception from the call reaches the caller.
            ManagementClient.Call("unRegisterCallback", P("callbackUri", CallbackUri()));
        }

        protected override void GetSystemStatus()
        {
            try
            {
                // The reply content is not read. Only the absence of an exception counts as a
                // heartbeat.
                ManagementClient.Call("getStatus");
                // Each success clears the missed-heartbeat count, and each failure in the catch
                // below adds one to it.
                MissedHeartbeat = 0;
                if (!Connected)
                {
                    // Connected is set before the follow-up calls. RegisterCallback and
                    // GetDoorList catch their own failures through Run, so those failures cannot
                    // reach the catch below or count as a missed heartbeat.
                    Connected = true;
                    // Raised only on the change from offline to online, not on every successful
                    // poll.
                    RaiseEvent(ISCommandType.ControllerComStatus, ISPoint.Controller, EventLine(ISEventCodes.PO001_ONLINE, DateTime.Now, "CONTROLLER", "", ""));
                    RegisterCallback();
                    GetDoorList();
                }
            }
            catch (Exception ex)
            {
                MissedHeartbeat++;
                Logger.Instance.LogException(ISLoggingLevel.Normal, Address, "GetSystemStatus", ex);
            }
            finally
            {
                // Runs on success and on failure alike: under the shared lock it records when this
                // poll ended and clears the requested flag, so that another status request can be
                // made.
                lock (_systemOnlineObject)
                {
                    _lastSystemTimeRequest = DateTime.Now;
                    _systemStatusRequested = false;
                }
            }
        }

        protected override void GetControllerInfo()
        {
            Run("GetControllerInfo", () =>
            {
                XElement status = ManagementClient.Call("getStatus");
                // Takes the first "version" element found anywhere in the reply. If there is none,
                // the cast gives null and the earlier ServerVersion is kept.
                ServerVersion = (string)status.Descendants("version").FirstOrDefault() ?? ServerVersion;
                // The version travels in the data field of an SE007 controller line.
                RaiseEvent(ISCommandType.GetControllerInfo, ISPoint.Controller, EventLine("SE007", DateTime.Now, "CONTROLLER", "", ServerVersion));
            });
        }

        protected override void GetDoorList()
        {
            Run("GetDoorList", () =>
            {
                // Door ids are the id children of the listAllAccessPoints return elements.
                List<string> doors = ManagementClient.Call("listAllAccessPoints").Elements("return").Select(IdOf).ToList();
                // LockIDs is replaced as a whole. LockProperties only gains entries for new doors,
                // so entries for doors that are no longer listed stay.
                LockIDs = doors;
                foreach (string door in doors)
                {
                    if (!LockProperties.ContainsKey(door)) LockProperties[door] = new LockLookup();
                }
                // One DoorList message carries one SE099 line per door, as event0, event1 and so
                // on.
                RaiseEvent(ISCommandType.DoorList, ISPoint.Doors, doors.Select(d => EventLine("SE099", DateTime.Now, "DOOR", d, "")).ToArray());
            });
        }

        protected override void ConfirmDoor(string doorID)
        {
            // Sends confirmed as the text "true".
            Run("ConfirmDoor", () => ManagementClient.Call("confirmAccessPoint", P("accessPointId", doorID), P("confirmed", true)));
        }

        protected override void RemoveAccessPoint(string doorID)
        {
            Run("RemoveAccessPoint", () =>
            {
                ManagementClient.Call("removeAccessPoint", P("accessPointId", doorID));
                // Reached only when the router call did not throw, so LockIDs keeps the door if
                // the removal failed.
                LockIDs.Remove(doorID);
            });
        }

        protected override void ReloadDoorInfo(List<string> doorID)
        {
            foreach (string door in doorID)
            {
                // Each door has its own Run, so a failure on one door is logged and the rest are
                // still reloaded.
                Run("ReloadDoorInfo", () => AccessControlClient.Call("reloadAccessPointProvisioningData", P("accessPointId", door), RequestID()));
            }
        }

        protected override void GetUserCount(string doorID)
        {
            Run("GetUserCount", () =>
            {
                // The first return value is the count. When the reply has none, the count is "0".
                string count = Returned(AccessControlClient.Call("getEntityIdCountForAccessPoint", P("accessPointId", doorID))).FirstOrDefault() ?? "0";
                RaiseEvent(ISCommandType.UserCount, ISPoint.Doors, EventLine("SE099", DateTime.Now, "DOOR", doorID, count));
            });
        }

        #endregion Callback and status

        #region Users and access levels

        private XElement BuildUser(ISUser user, ISCredential cred)
        {
            // The card number as 12 lower-case hex digits (card 4660 gives "000000001234") becomes
            // the router user id. Two credentials with the same card number therefore share one
            // router user.
            XElement u = new XElement("user", P("id", GetAssaAbloyID(cred.CardNumber.ToString("x12"), AssaAbloyIDType.User)));
            // Both flags can be present, each as its own userFlags element.
            if (cred.ADA) u.Add(P("userFlags", "EXTENDED"));
            // Suspended when either the person is disabled or the card is inactive.
            if (!user.UserEnabled || !cred.CardActive) u.Add(P("userFlags", "SUSPENDED"));
            // A raw card value takes precedence and goes as stringValue. Without it, the numeric
            // card number goes as intValue.
            XElement value = string.IsNullOrEmpty(cred.CardRaw) ? P("intValue", cred.CardNumber) : P("stringValue", cred.CardRaw);
            // The format is CardTypeString when it is set, otherwise the name of CardType. The
            // card is credential ordinal 0.
            u.Add(new XElement("credentials", P("format", string.IsNullOrEmpty(cred.CardTypeString) ? cred.CardType.ToString() : cred.CardTypeString),
                P("ordinal", 0), new XElement("value", value), P("facilityCode", cred.FacilityCode)));
            // People with no PIN show as "" (two quote marks).
            if (!string.IsNullOrEmpty(cred.PIN) && cred.PIN != "\"\"")
            {
                // The PIN goes as a second credential, ordinal 1, on the same router user.
                u.Add(new XElement("credentials", P("format", "PIN_CODE"), P("ordinal", 1), new XElement("value", P("stringValue", cred.PIN))));
            }
            // DateTime.MinValue means no date, so the element is left out. The "s" format gives
            // yyyy-MM-ddTHH:mm:ss.
            if (cred.ActivationDate != DateTime.MinValue) u.Add(P("validFrom", cred.ActivationDate.ToString("s")));
            if (cred.ExpirationDate != DateTime.MinValue) u.Add(P("validTo", cred.ExpirationDate.ToString("s")));
            return u;
        }

        protected override void AddOrModifyUser(List<ISUser> user)
        {
            Run("AddOrModifyUser", () => DownloadUsers(user));
        }

        /// <summary>Adds or modifies one router user per credential and sets the authorizations it belongs to; returns the ids sent.</summary>
        private List<string> DownloadUsers(List<ISUser> users)
        {
            // Fetched once and extended as users are sent, so no id list is fetched per user.
            List<string> userIds = GetIds("User");
            // All authorizations and their members are loaded once and then changed locally below,
            // so later credentials see the membership as it now stands without another fetch.
            List<XElement> auths = Find("Authorization", GetIds("Authorization"));
            List<string> sent = new List<string>();
            foreach (ISUser user in users)
            {
                foreach (ISCredential cred in user.Credentials)
                {
                    XElement u = BuildUser(user, cred);
                    string id = IdOf(u);
                    AddOrModify("User", u, userIds);
                    // Adding the id right away means a later credential with the same card number
                    // is sent as a modify rather than a second add.
                    userIds.Add(id);
                    sent.Add(id);

                    // Authorization ids are the access level prefix, a dash and the schedule.
                    string[] levels = GenerateAccessLevels(user, cred.VIP);
                    foreach (XElement auth in auths)
                    {
                        string authId = IdOf(auth);
                        // The dash stops a shorter prefix from matching a longer one: the prefix
                        // "ab" matches "ab-x" but not "abc-x".
                        bool wanted = levels.Any(l => authId.StartsWith(l + "-"));
                        List<XElement> members = auth.Elements("userId").ToList();
                        bool present = members.Any(m => m.Value == id);
                        // Brings this user's membership in line with its levels across every
                        // authorization on the router, adding where it is wanted and missing and
                        // removing where it is present and unwanted.
                        if (wanted && !present)
                        {
                            AccessControlClient.Call("addUsersToAuthorization", P("userId", id), P("authorizationId", authId), RequestID());
                            // The local copy is updated to match the router, so later checks in
                            // this run read the current membership.
                            auth.Add(P("userId", id));
                        }
                        else if (!wanted && present)
                        {
                            AccessControlClient.Call("removeUsersFromAuthorization", P("userId", id), P("authorizationId", authId), RequestID());
                            // Removes the matching userId elements from the local authorization
                            // element.
                            members.Where(m => m.Value == id).Remove();
                        }
                    }
                }
            }
            // One id per credential sent, in order. FullDownloadUsers uses this list to decide
            // which users to keep.
            return sent;
        }

        protected override void FullDownloadUsers(List<ISUser> users)
        {
            Run("FullDownloadUsers", () =>
            {
                // The ids are fetched again after sending, so the users just added are in that
                // list and Except drops them from the removal.
                List<string> sent = DownloadUsers(users);
                // A full download also removes the router users that are not in the list.
                foreach (string id in GetIds("User").Except(sent))
                {
                    // The cascading remove also takes the user out of anything that refers to it
                    // on the router.
                    AccessControlClient.Call("removeUserCascading", P("userId", id), RequestID());
                }
            });
        }

        protected override void RemoveUser(ISUser user)
        {
            Run("RemoveUser", () =>
            {
                List<string> userIds = GetIds("User");
                foreach (ISCredential cred in user.Credentials)
                {
                    string id = GetAssaAbloyID(cred.CardNumber.ToString("x12"), AssaAbloyIDType.User);
                    // Credentials with no router user are skipped without a call.
                    if (userIds.Contains(id)) AccessControlClient.Call("removeUserCascading", P("userId", id), RequestID());
                }
            });
        }

        /// <summary>Sends the authorizations of the access levels; returns their ids.</summary>
        private List<string> DownloadAccessLevels(List<ISAccessLevel> accessLevels)
        {
            List<string> existing = GetIds("Authorization");
            // The current authorizations are keyed by id so that the build below can copy each
            // one's members.
            Dictionary<string, XElement> current = Find("Authorization", existing).ToDictionary(IdOf);
            List<string> sent = new List<string>();
            // Levels with no time-and-door pairs send nothing. A full download therefore removes
            // their authorizations, because their ids never enter the sent list.
            foreach (ISAccessLevel level in accessLevels.Where(a => a.TimeAndDoors.Count > 0))
            {
                foreach (KeyValuePair<ushort, List<string>> td in level.TimeAndDoors)
                {
                    // Level 26 with schedule 3 gives "001a-000000000003". Both authorization ids
                    // of the pair are built from this suffix.
                    string suffix = level.AccessLevelID.ToString("x4") + "-" + td.Key.ToString("x12");
                    string scheduleId = GetAssaAbloyID(td.Key.ToString("x12"), AssaAbloyIDType.Schedule);
                    // A normal and a VIP (deadbolt override) authorization per level and schedule, with the same doors.
                    string[,] kinds = level.IsDoubleTap
                        ? new string[,] { { GetAssaAbloyID(suffix, AssaAbloyIDType.DoubleTapLevel), "UAPM" }, { GetAssaAbloyID(suffix, AssaAbloyIDType.DoubleTapVipAuthorityLevel), "ACCESS_OVERRIDE_DEADBOLT" } }
                        : new string[,] { { GetAssaAbloyID(suffix, AssaAbloyIDType.AuthorityLevel), "ACCESS" }, { GetAssaAbloyID(suffix, AssaAbloyIDType.VipAuthorityLevel), "ACCESS_OVERRIDE_DEADBOLT" } };
                    // Row 0 is the normal authorization and row 1 the VIP one.
                    for (int k = 0; k < 2; k++)
                    {
                        string id = kinds[k, 0];
                        // Distinct sends each door once, even when the level lists it more than
                        // once.
                        XElement auth = new XElement("authorization", P("id", id), P("scheduleId", scheduleId), P("authorizationType", kinds[k, 1]),
                            td.Value.Distinct().Select(d => P("accessPointId", d)));
                        // Users already in the authorization stay in it.
                        XElement old;
                        // Copying the existing userId elements keeps the current members when an
                        // access level is changed. Membership itself is managed by DownloadUsers.
                        if (current.TryGetValue(id, out old)) auth.Add(old.Elements("userId"));
                        AddOrModify("Authorization", auth, existing);
                        sent.Add(id);
                    }
                }
            }
            // Holds two ids per level and schedule pair.
            return sent;
        }

        protected override void BulkAddOrModifyAccessLevel(List<ISAccessLevel> accessLevels)
        {
            Run("BulkAddOrModifyAccessLevel", () => DownloadAccessLevels(accessLevels));
        }

        protected override void FullDownloadAccessLevel(List<ISAccessLevel> accessLevels)
        {
            Run("FullDownloadAccessLevel", () =>
            {
                List<string> sent = DownloadAccessLevels(accessLevels);
                // Removes every authorization on the router that this download did not produce.
                foreach (string id in GetIds("Authorization").Except(sent))
                {
                    AccessControlClient.Call("removeAuthorization", P("authorizationId", id), RequestID());
                }
            });
        }

        protected override void RemoveAccessLevel(List<ISAccessLevel> accessLevels)
        {
            Run("RemoveAccessLevel", () =>
            {
                // A throwaway ISUser collects the level ids so that GenerateAccessLevels can give
                // their prefixes, for both the normal and the VIP flag.
                ISUser levels = new ISUser();
                foreach (ISAccessLevel a in accessLevels) levels.AddAccessLevel(a.AccessLevelID);
                string[] prefixes = GenerateAccessLevels(levels, false).Concat(GenerateAccessLevels(levels, true)).ToArray();
                // Every schedule of a level shares its prefix, so this removes all authorizations
                // of the level whatever their schedule.
                foreach (string id in GetIds("Authorization").Where(i => prefixes.Any(p => i.StartsWith(p + "-"))))
                {
                    AccessControlClient.Call("removeAuthorization", P("authorizationId", id), RequestID());
                }
            });
        }

        #endregion Users and access levels

        #region Schedules and holidays

        private static ISTimeInterval[] Intervals(ISTimeSchedule ts)
        {
            // The order gives each interval its number: position i is interval i + 1 in the
            // day-period ids.
            return new ISTimeInterval[] { ts.Interval1, ts.Interval2, ts.Interval3, ts.Interval4, ts.Interval5, ts.Interval6,
                ts.Interval7, ts.Interval8, ts.Interval9, ts.Interval10, ts.Interval11, ts.Interval12 };
        }

        /// <summary>
        /// Used for the start and end of both day periods and day exceptions.
        /// </summary>
        private static XElement Time(string name, int hhmm)
        {
            // Times are HHMM integers: 830 is 8:30.
            return new XElement(name, P("hour", hhmm / 100), P("minute", hhmm % 100));
        }

        protected override void AddOrModifyTimeschedule(List<ISTimeSchedule> timeSchedules)
        {
            Run("AddOrModifyTimeschedule", () =>
            {
                List<string> scheduleIds = GetIds("Schedule");
                List<string> dayPeriodIds = GetIds("DayPeriod");
                foreach (ISTimeSchedule ts in timeSchedules)
                {
                    // Schedule 3 gives the id from "000000000003". DownloadAccessLevels and the
                    // door modes build the same id from a schedule number.
                    XElement schedule = new XElement("schedule", P("id", GetAssaAbloyID(ts.ScheduleID.ToString("x12"), AssaAbloyIDType.Schedule)));
                    ISTimeInterval[] intervals = Intervals(ts);
                    // The set holds the holiday groups of every interval in use, each group once,
                    // so the schedule lists each group only once.
                    HashSet<int> holidayGroups = new HashSet<int>();
                    for (int i = 0; i < intervals.Length; i++)
                    {
                        ISTimeInterval ti = intervals[i];
                        // Schedule 5, interval 12 gives "0005-00000000000c". RemoveDayPeriod
                        // rebuilds the same id.
                        string dpId = GetAssaAbloyID(ts.ScheduleID.ToString("x4") + "-" + (i + 1).ToString("x12"), AssaAbloyIDType.DayPeriod);
                        // Select with index turns the weekday flags into names: a Monday and
                        // Friday interval gives ["MONDAY", "FRIDAY"]. A null interval gives no
                        // days.
                        string[] days = ti == null ? new string[0] : new[] { ti.Monday, ti.Tuesday, ti.Wedensday, ti.Thursday, ti.Friday, ti.Saturday, ti.Sunday }
                            .Select((on, d) => on ? new[] { "MONDAY", "TUESDAY", "WEDNESDAY", "THURSDAY", "FRIDAY", "SATURDAY", "SUNDAY" }[d] : null).Where(d => d != null).ToArray();
                        // A stop time of 0 or no weekday means the interval is unused: its day period goes.
                        if (ti == null || ti.StopTime == 0 || days.Length == 0)
                        {
                            // The day period is removed only when the router has it.
                            // RemoveDayPeriod checks the list again itself.
                            if (dayPeriodIds.Contains(dpId)) RemoveDayPeriod(ts.ScheduleID, i + 1, dayPeriodIds.ToArray());
                            continue;
                        }
                        bool[] hol = { ti.Holiday1, ti.Holiday2, ti.Holiday3, ti.Holiday4, ti.Holiday5, ti.Holiday6, ti.Holiday7, ti.Holiday8 };
                        // The holiday flags map to groups 1 to 8.
                        for (int h = 0; h < hol.Length; h++) if (hol[h]) holidayGroups.Add(h + 1);
                        // An interval from 830 to 1700 on Monday gives start 8:30, end 17:00 and
                        // one weekDays element.
                        XElement dp = new XElement("dayPeriod", P("id", dpId), new XElement("timePeriods", Time("start", ti.StartTime), Time("end", ti.StopTime)),
                            days.Select(d => P("weekDays", d)));
                        AddOrModify("DayPeriod", dp, dayPeriodIds);
                        // The schedule refers only to the day periods that were written. The
                        // removed or skipped intervals are left out.
                        schedule.Add(P("dayPeriodId", dpId));
                    }
                    // Holiday group 3 gives an id from "0003-000000000000". This is the same id
                    // AddHoliday builds for a subtractive schedule with ScheduleID 3, which joins
                    // time schedules to holiday groups.
                    schedule.Add(holidayGroups.Select(h => P("dayExceptionGroupId", GetAssaAbloyID(((uint)h).ToString("x4") + "-" + 0.ToString("x12"), AssaAbloyIDType.HolidayGroup))));
                    // Written after its day periods, so every dayPeriodId it lists already exists.
                    AddOrModify("Schedule", schedule, scheduleIds);
                }
            });
        }

        protected override void BulkAddOrModifyTimeschedule(List<ISTimeSchedule> timeSchedules)
        {
            // Bulk updates take the same path as single ones.
            AddOrModifyTimeschedule(timeSchedules);
        }

        protected override void DeleteTimeSchedule(ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            Run("DeleteTimeSchedule", () =>
            {
                foreach (ISTimeSchedule ts in timeSchedules)
                {
                    // All the removals share one Run, so an exception from one call skips the
                    // schedules after it.
                    AccessControlClient.Call("removeSchedule", P("scheduleId", GetAssaAbloyID(ts.ScheduleID.ToString("x12"), AssaAbloyIDType.Schedule)), RequestID());
                }
            });
        }

        protected override string RemoveDayPeriod(int scheduleId, int interval, string[] dayPeriodsInDSR)
        {
            string dpId = GetAssaAbloyID(scheduleId.ToString("x4") + "-" + interval.ToString("x12"), AssaAbloyIDType.DayPeriod);
            // Returns an empty string without calling the router when the day period is not in the
            // given list.
            if (!dayPeriodsInDSR.Contains(dpId)) return string.Empty;
            // Detaches the day period from its schedule before deleting it.
            AccessControlClient.Call("removeDayPeriodFromSchedule", P("dayPeriodId", dpId), P("scheduleId", GetAssaAbloyID(scheduleId.ToString("x12"), AssaAbloyIDType.Schedule)), RequestID());
            AccessControlClient.Call("removeDayPeriod", P("dayPeriodId", dpId), RequestID());
            return dpId;
        }

        /// <summary>Each subtractive schedule is a day exception group (its holiday group) whose day exceptions are replaced.</summary>
        protected override void AddHoliday(List<SubtractiveSchedule> subSchedule)
        {
            Run("AddHoliday", () =>
            {
                List<string> groupIds = GetIds("DayExceptionGroup");
                Dictionary<string, XElement> groups = Find("DayExceptionGroup", groupIds).ToDictionary(IdOf);
                foreach (SubtractiveSchedule ss in subSchedule)
                {
                    // Built the same way as the holiday-group ids in AddOrModifyTimeschedule, so
                    // schedules that point at group N reach this group.
                    string groupId = GetAssaAbloyID(ss.ScheduleID.ToString("x4") + "-" + 0.ToString("x12"), AssaAbloyIDType.HolidayGroup);
                    XElement group = new XElement("dayExceptionGroup", P("id", groupId), P("name", ss.HolidayName));
                    foreach (ScheduleItem item in ss.ScheduleItem ?? new List<ScheduleItem>())
                    {
                        // One exception per calendar day from the start date to the stop date,
                        // inclusive. A stop date before the start date gives none.
                        for (DateTime day = item.Start.Date; day <= item.Stop.Date; day = day.AddDays(1))
                        {
                            XElement exception = new XElement("dayException", P("id", GetAssaAbloyID(ss.ScheduleID.ToString("x4"), AssaAbloyIDType.Holiday)),
                                new XElement("localDate", P("year", day.Year), P("month", day.Month), P("dayOfMonth", day.Day)),
                                new XElement("timePeriods", Time("start", day == item.Start.Date ? item.Start.Hour * 100 + item.Start.Minute : 0),
                                    Time("end", day == item.Stop.Date && item.Stop.TimeOfDay != TimeSpan.Zero ? item.Stop.Hour * 100 + item.Stop.Minute : 2359)));
                            // Each exception is created before the group refers to it.
                            AccessControlClient.Call("addDayException", exception, RequestID());
                            group.Add(P("dayExceptionIds", IdOf(exception)));
                        }
                    }
                    // The group now lists only the exceptions made in this run.
                    AddOrModify("DayExceptionGroup", group, groupIds);
                    // Holiday ids are random, so the group's earlier day exceptions are removed once it points at the new ones.
                    XElement old;
                    if (groups.TryGetValue(groupId, out old))
                    {
                        // The earlier exceptions are removed only after the group has been saved
                        // without them.
                        foreach (XElement e in old.Elements("dayExceptionIds")) AccessControlClient.Call("removeDayException", P("dayExceptionId", e.Value), RequestID());
                    }
                }
            });
        }

        protected override void AddOrModifyHoliday(List<ISHoliday> holidays)
        {
            // Holidays are regrouped into one subtractive schedule per holiday group and sent as
            // groups.
            AddHoliday(HolidaysToSchedules(holidays));
        }

        /// <summary>A holiday goes into the holiday group (1..8) of each HolidayGroupN it is marked for.</summary>
        internal static List<SubtractiveSchedule> HolidaysToSchedules(List<ISHoliday> holidays)
        {
            List<SubtractiveSchedule> groups = new List<SubtractiveSchedule>();
            for (uint g = 1; g <= 8; g++)
            {
                // A holiday marked for groups 2 and 5 ends up in the schedules for groups 2 and 5.
                SubtractiveSchedule ss = new SubtractiveSchedule() { ScheduleID = g, HolidayName = "Holiday group " + g.ToString(), ScheduleItem = new List<ScheduleItem>() };
                foreach (ISHoliday h in holidays)
                {
                    bool[] marks = { h.HolidayGroup1, h.HolidayGroup2, h.HolidayGroup3, h.HolidayGroup4, h.HolidayGroup5, h.HolidayGroup6, h.HolidayGroup7, h.HolidayGroup8 };
                    // marks is zero-based, so group g reads marks[g - 1].
                    if (marks[g - 1]) ss.ScheduleItem.Add(new ScheduleItem() { Start = h.StartDate, Stop = h.StopDate, IsOneTime = true });
                }
                // Groups with no marked holidays are left out, so AddHoliday leaves those groups
                // on the router untouched.
                if (ss.ScheduleItem.Count > 0) groups.Add(ss);
            }
            return groups;
        }

        protected override void RemoveHoliday(List<ISHoliday> holidays)
        {
            Run("RemoveHoliday", () =>
            {
                // All the router's day exceptions are loaded once and checked against every
                // holiday.
                List<XElement> exceptions = Find("DayException", GetIds("DayException"));
                foreach (ISHoliday h in holidays)
                {
                    foreach (XElement e in exceptions)
                    {
                        XElement d = e.Element("localDate");
                        // The date is rebuilt from the localDate year, month and dayOfMonth.
                        DateTime date = new DateTime((int)d.Element("year"), (int)d.Element("month"), (int)d.Element("dayOfMonth"));
                        // Every exception dated within the holiday's start and stop dates,
                        // inclusive, is removed, whichever group it belongs to.
                        if (date >= h.StartDate.Date && date <= h.StopDate.Date) AccessControlClient.Call("removeDayException", P("dayExceptionId", IdOf(e)), RequestID());
                    }
                }
            });
        }

        #endregion Schedules and holidays

        #region Doors

        internal override void PulseRelay(string doorID, long duration)
        {
            // Not wrapped in Run, so a failure reaches the caller. The duration is sent as given.
            AccessControlClient.Call("pulseOpen", P("accessPointId", doorID), P("duration", duration));
        }

        /// <summary>Door groups with a time schedule: an UNLOCK access point mode per group; a group without schedule or doors is removed.</summary>
        protected override void AddOrModifyDoorSchedule(List<ISDeviceGroupArea> areas)
        {
            Run("AddOrModifyDoorSchedule", () =>
            {
                List<string> modeIds = GetIds("AccessPointMode");
                foreach (ISDeviceGroupArea area in areas)
                {
                    // The access point mode id comes from the door group's own id, so each group
                    // has exactly one mode.
                    string id = GetAssaAbloyID(area.DeviceGroupAreaID.ToString("x12"), AssaAbloyIDType.AccessPointMode);
                    // A group with no time schedule (0) or no doors has its mode removed if the
                    // router has one.
                    if (area.TimeScheduleID == 0 || area.DeviceIDs == null || area.DeviceIDs.Count == 0)
                    {
                        if (modeIds.Contains(id)) AccessControlClient.Call("removeAccessPointMode", P("accessPointModeId", id), RequestID());
                        continue;
                    }
                    // The mode gets one accessPointIds element per door in the group.
                    XElement mode = new XElement("accessPointMode", P("id", id), P("scheduleId", GetAssaAbloyID(area.TimeScheduleID.ToString("x12"), AssaAbloyIDType.Schedule)),
                        P("accessPointModeType", "UNLOCK"), area.DeviceIDs.Select(d => P("accessPointIds", d)));
                    AddOrModify("AccessPointMode", mode, modeIds);
                }
            });
        }

        protected override void ClearDoorSchedule()
        {
            Run("ClearDoorSchedule", () =>
            {
                foreach (string id in GetIds("AccessPointMode"))
                {
                    // Removes every mode, including the always-on reader-mode ones made by
                    // ChangeReaderMode.
                    AccessControlClient.Call("removeAccessPointMode", P("accessPointModeId", id), RequestID());
                }
            });
        }

        /// <summary>Empties and restores the doors of every access point mode, so that the router sends each mode again.</summary>
        protected override void RefreshDoorSchedule()
        {
            Run("RefreshDoorSchedule", () =>
            {
                foreach (XElement mode in Find("AccessPointMode", GetIds("AccessPointMode")))
                {
                    // A copy without its doors. A find reply names the element "return", which is
                    // renamed to accessPointMode.
                    XElement emptied = new XElement(mode.Name.LocalName == "return" ? "accessPointMode" : mode.Name.LocalName, mode.Elements().Where(e => e.Name != "accessPointIds"));
                    // The first write clears the doors and the second restores the original
                    // children.
                    AccessControlClient.Call("modifyAccessPointMode", emptied, RequestID());
                    AccessControlClient.Call("modifyAccessPointMode", new XElement("accessPointMode", mode.Elements()), RequestID());
                }
            });
        }

        /// <summary>
        /// Unlocked unlocks the door and Locked/card modes lock it. The other modes put the door into an always-on
        /// access point mode of that type (and take it out of the other always-on modes) and lock it.
        /// </summary>
        protected override void ChangeReaderMode(string doorID, ISReaderMode readerMode)
        {
            Run("ChangeReaderMode", () =>
            {
                // The modes not listed here, such as Unlocked, leave the type null: the door is
                // taken out of the always-on modes and only locked or unlocked.
                string type = null;
                switch (readerMode)
                {
                    case ISReaderMode.CardAndPIN:
                    case ISReaderMode.CardRaw_And_PIN:
                    case ISReaderMode.Primary_Then_Secondary: type = "ACCESSMODE_PRIMARY_THEN_SECONDARY"; break;
                    case ISReaderMode.CardOrPIN:
                    case ISReaderMode.CardRaw_Or_PIN:
                    case ISReaderMode.Primary_Or_Secondary: type = "ACCESSMODE_PRIMARY_OR_SECONDARY"; break;
                    case ISReaderMode.Primary_And_Secondary: type = "ACCESSMODE_PRIMARY_AND_SECONDARY"; break;
                    case ISReaderMode.PrimaryCredential:
                    case ISReaderMode.PIN: type = "ACCESSMODE_PRIMARY"; break;
                    case ISReaderMode.First_Person_In: type = "FIRST_PERSON_THROUGH"; break;
                }
                // Reader mode 5 gives an id from "000000000005", so each reader mode has one
                // shared router mode for all its doors.
                string modeId = GetAssaAbloyID(((int)readerMode).ToString("x12"), AssaAbloyIDType.ReaderMode);
                List<string> modeIds = GetIds("AccessPointMode");
                foreach (XElement mode in Find("AccessPointMode", modeIds))
                {
                    // Only always-on modes that list this door, other than the target mode, lose
                    // the door. Modes on other schedules keep it.
                    if ((string)mode.Element("scheduleId") == ALWAYS_TIME_SCHEDULE && IdOf(mode) != modeId && mode.Elements("accessPointIds").Any(e => e.Value == doorID))
                    {
                        AccessControlClient.Call("modifyAccessPointMode", new XElement("accessPointMode", mode.Elements().Where(e => !(e.Name == "accessPointIds" && e.Value == doorID))), RequestID());
                    }
                }
                if (type != null)
                {
                    XElement current = Find("AccessPointMode", new[] { modeId }).FirstOrDefault();
                    // Union keeps the doors already in the mode and adds this door once.
                    IEnumerable<string> doors = current == null ? new[] { doorID } : current.Elements("accessPointIds").Select(e => e.Value).Union(new[] { doorID });
                    AddOrModify("AccessPointMode", new XElement("accessPointMode", P("id", modeId), P("scheduleId", ALWAYS_TIME_SCHEDULE), P("accessPointModeType", type),
                        doors.Select(d => P("accessPointIds", d))), modeIds);
                }
                // Unlocked unlocks the door. Every other mode, including those with an always-on
                // mode, locks it.
                AccessControlClient.Call(readerMode == ISReaderMode.Unlocked ? "unlock" : "lock", P("accessPointId", doorID));
            });
        }

        protected override void ChangeReaderMode(ushort pointID, ISReaderMode mode)
        {
            // The numeric point id is used as the door id string.
            ChangeReaderMode(pointID.ToString(), mode);
        }

        private void SendConfiguration(string doorID, Dictionary<int, object> parameters)
        {
            XElement config = new XElement("Configuration", new XAttribute("row", 0));
            foreach (KeyValuePair<int, object> p in parameters)
            {
                // Parameter 83 with value true goes as BOOL "1". An int, long, uint or ushort goes
                // as INT, and any other value, short and byte included, goes as STRING.
                string type = p.Value is bool ? "BOOL" : (p.Value is int || p.Value is long || p.Value is uint || p.Value is ushort) ? "INT" : "STRING";
                object value = p.Value is bool ? ((bool)p.Value ? "1" : "0") : p.Value;
                config.Add(new XElement("configitem", P("paramname", p.Key), new XElement("paramvalue", new XAttribute("paramtype", type), value)));
            }
            // The configuration goes to the lock as a SETCONFIGPARAM device-specific command on
            // the door.
            AccessControlClient.Call("deviceSpecificCommand", P("accessPointId", doorID),
                new XElement("deviceSpecificCommand", P("commandName", "SETCONFIGPARAM"), new XElement("commandPayload", config)));
        }

        protected override void UpdateControllerSettings(string doorID, AssaLockSettings settings)
        {
            // A failed send is logged by Run.
            Run("UpdateControllerSettings", () => SendConfiguration(doorID, settings.Parameters));
        }

        protected override void ProcessSetDataCommand(ISCommand cmd)
        {
            // Only "Panic" is a set command here: lock configuration parameter 83 (BOOL).
            if ((string)cmd.Parameters["SetCommand"] == "Panic")
            {
                // The door id and the flag are read inside Run, so a missing or wrongly typed
                // parameter is logged rather than thrown.
                Run("SetPanicMode", () => SendConfiguration((string)cmd.Parameters["DoorID"], new Dictionary<int, object>() { { 83, (bool)cmd.Parameters["Panic"] } }));
            }
        }

        /// <summary>ClearDSR: removes every user, authorization, access point mode and schedule from the router.</summary>
        protected override void ClearController()
        {
            Run("ClearController", () =>
            {
                // Users go first, then authorizations, modes and schedules. Day periods and day
                // exceptions are not removed here.
                foreach (string id in GetIds("User")) AccessControlClient.Call("removeUserCascading", P("userId", id), RequestID());
                foreach (string id in GetIds("Authorization")) AccessControlClient.Call("removeAuthorization", P("authorizationId", id), RequestID());
                foreach (string id in GetIds("AccessPointMode")) AccessControlClient.Call("removeAccessPointMode", P("accessPointModeId", id), RequestID());
                foreach (string id in GetIds("Schedule")) AccessControlClient.Call("removeSchedule", P("scheduleId", id), RequestID());
            });
        }

        protected override void RebootController()
        {
            // Only logs. Nothing is sent to the router.
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Normal, "Controller " + ControllerID.ToString() + " - the door service router has no reboot command");
        }

        protected override void ModifyCardFormat(List<ISCardFormat> format)
        {
            // Only logs. The formats are not sent to the router.
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Normal, "Controller " + ControllerID.ToString() + " - card formats are read from " + "dsrCardFormats.xml");
        }

        #endregion Doors

        #region Events

        protected override void GetAuditTrail(DateTime rowToStart)
        {
            // The loop runs over a copy of LockIDs, so changes to the list during the loop do not
            // affect it.
            foreach (string door in LockIDs.ToList())
            {
                // Each door has its own Run, so a failure on one door does not stop the others.
                Run("GetAuditTrail", () =>
                {
                    // Asks for the log entries from rowToStart up to now, in the "s" format.
                    XElement logs = AccessControlClient.Call("getLogsByDate", P("accessPointId", door), P("from", rowToStart.ToString("s")), P("to", DateTime.Now.ToString("s")));
                    // Entries are taken both from nested logEntry elements and from direct return
                    // children. Each is parsed as a live event for this door.
                    foreach (XElement entry in logs.Descendants("logEntry").Concat(logs.Elements("return"))) ParseRealtimeEvent(entry, door);
                });
            }
        }

        internal override void ParseRealtimeUpdate(XElement pointStatus)
        {
            // The door id comes from the id attribute of the status update.
            string id = (string)pointStatus.Attribute("id");
            Run("ParseRealtimeUpdate", () =>
            {
                XElement status = ManagementClient.Call("getAccessPointStatus", P("accessPointId", id));
                // Takes the first "online" element in the reply. When there is none, the status
                // sent is empty.
                string online = (string)status.Descendants("online").FirstOrDefault() ?? string.Empty;
                RaiseEvent(ISCommandType.DoorStatus, ISPoint.Doors, EventLine("SE099", DateTime.Now, "DOOR", id, online));
            });
        }

        /// <summary>Router log codes that become events: access granted/denied on the reader, door held/forced/closed/open.</summary>
        internal static string EventCodeOf(string logCode)
        {
            if (logCode == null) return null;
            // Prefix matches: any code beginning ACCESS_GRANTED is RO001. The door codes below
            // must match exactly.
            if (logCode.StartsWith("ACCESS_GRANTED")) return "RO001";
            if (logCode.StartsWith("ACCESS_DENIED")) return "RO009";
            switch (logCode)
            {
                case "DOOR_HELD": return "IO008";
                case "DOOR_FORCED": return "IO009";
                case "DOOR_CLOSE": return "IO011";
                case "DOOR_OPEN": return "IO012";
            }
            return null;
        }

        internal override void ParseRealtimeEvent(XElement node, string doorID)
        {
            string code = EventCodeOf((string)node.Element("code"));
            // Log codes with no mapping raise no event.
            if (code == null) return;
            DateTime time;
            // When the timestamp cannot be parsed, the current time is used.
            if (!DateTime.TryParse((string)node.Element("timeStamp"), out time)) time = DateTime.Now;
            string card = string.Empty;
            foreach (XElement data in node.Elements("logData"))
            {
                string name = (string)data.Element("name");
                // The value is the first leaf element that is not the name, whatever its type
                // element is called.
                string value = data.Descendants().Where(e => !e.HasElements && e.Name != "name").Select(e => e.Value).FirstOrDefault();
                // A userId always sets the card. A primaryCredential is looked up only while no
                // card has been found, so a userId takes precedence.
                if (string.Equals(name, "userId", StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(value)) card = IDtoInt(value);
                else if (string.Equals(name, "primaryCredential", StringComparison.OrdinalIgnoreCase) && card.Length == 0 && !string.IsNullOrEmpty(value)) card = MatchCardLookupDatabase(doorID, value);
            }
            // Records the event time for the door and for the router as a whole.
            if (LockProperties.ContainsKey(doorID)) LockProperties[doorID].LastEvent = time;
            _lastEventTime = time;
            // RO codes are reader events and the rest are door events.
            bool reader = code.StartsWith("RO");
            RaiseEvent(ISCommandType.EventUpdate, reader ? ISPoint.Reader : ISPoint.Doors, EventLine(code, time, reader ? "READER" : "DOOR", doorID, card));
        }

        /// <summary>
        /// Decodes a raw card read (hex) with the driver's card formats: the primary format first, then the others whose
        /// bit count fits. The card number is CardNumberBits bits at CardNumberOffset (after the sentinel bit, if any).
        /// </summary>
        protected override string MatchCardLookupDatabase(string doorId, string cardRaw)
        {
            // Each hex digit becomes four bits: "1A" gives "00011010".
            string bits = string.Concat(cardRaw.Trim().Select(c => Convert.ToString(Convert.ToInt32(c.ToString(), 16), 2).PadLeft(4, '0')));
            // True sorts before false, so the primary format is tried first.
            foreach (AssaDecodeFormat f in (CardFormats ?? new List<AssaDecodeFormat>()).OrderByDescending(f => f.IsPrimary))
            {
                int length = f.NumBits + (f.HasSentinel ? 1 : 0);
                // A format is skipped when it has no bits, when the read is too short, or when its
                // card-number field runs past the format's length.
                if (f.NumBits == 0 || length > bits.Length || f.CardNumberOffset + f.CardNumberBits > f.NumBits) continue;
                // The format's bits are taken from the right-hand end of the read. For "0F" and a
                // four-bit format the string is "1111". With a sentinel the length is five and the
                // first of those bits is dropped.
                string card = bits.Substring(bits.Length - length + (f.HasSentinel ? 1 : 0));
                // The first format that fits decides the result. Offset 0 and four bits of "1111"
                // give "15", and no later format is tried.
                return Convert.ToUInt64(card.Substring(f.CardNumberOffset, f.CardNumberBits), 2).ToString();
            }
            // Empty when no formats are set or none fits the read.
            return string.Empty;
        }

        #endregion Events
    }
}
