/*
 * Keeps an Axis door controller's access profiles, credentials and time schedules in line with the
 * host's access levels and time schedules. Each operation is written twice: once against the
 * current PACS and schedule service clients, and once against the legacy clients with the same
 * steps on the legacy types. Access levels map to profile tokens of the form "Access_Level_<id>",
 * with an optional door suffix, and time schedules map to "time_schedule_<id>" plus two holiday
 * companion schedules. The clear methods list what the device holds and remove what is not wanted,
 * and the remove methods delete profiles before rewriting the credentials that still name them.
 * Exceptions from the service calls are caught and logged, not rethrown.
 */
namespace AxisInterface
{
    using System;
    using System.Linq;
    using System.Text;
    using System.Xml.Linq;
    using System.Xml.XPath;
    using System.Collections.Generic;
    using IS2000Common;
    using IS2000Common.BaseClass;
    using IS2000Common.Enums;
    using PACSAxisService;
    using ScheduleService;

    /// <summary>
    /// AxisController inherits from WebAccessControlController in ISCommon
    /// </summary>
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Builds the set of profile tokens that acl still needs, then removes every device profile
        /// that is neither in that set nor the one fixed token below. For access level 7 with a
        /// door at index 0 and another at index 1, the kept tokens are "Access_Level_7_Door1" and
        /// "Access_Level_7_Door2".
        /// </summary>
        private void ClearAccessLevels(List<AxisAccessLevel> acl)
        {
            try
            {
                AccessProfile[] accessProfiles;
                // The profile list is read once from the device, and the tokens in it are compared
                // against the kept set further down.
                _pacsAxisService.GetAccessProfileList(null, null, out accessProfiles);
                List<string> profilesToRemove = new List<string>();
                List<string> levelsToKeep = new List<string>();
                bool hasDoor1 = false;
                bool hasDoor2 = false;
                foreach (AxisAccessLevel level in acl)
                {
                    Dictionary<ushort, List<ushort>> timeAnddoors = level.TimeAndDoors;

                    foreach (ushort time in timeAnddoors.Keys)
                    {
                        // The flags are reset for each time key, so each time entry's door list is
                        // judged on its own. A level whose doors appear under several times adds
                        // its token once per time. The kept list can therefore hold duplicates,
                        // which Contains handles without harm.
                        hasDoor1 = false;
                        hasDoor2 = false;
                        foreach (ushort doorid in timeAnddoors[time])
                        {
                            // The door ID is turned into a door token and then into a door index.
                            // Index 0 marks Door1 and index 1 marks Door2, and any other result is
                            // ignored.
                            string token = PointIDToToken(doorid, TokenType.Door,TokenType.Door);
                            int temp = TokenToID(token, TokenType.DoorToken);
                            if (temp == 0) { hasDoor1 = true; }
                            else if (temp == 1) { hasDoor2 = true; }
                        }
                        if (hasDoor1) { levelsToKeep.Add("Access_Level_" + level.AccessLevelID.ToString() + "_Door1"); }
                        // The Door2 token is kept only when _doors holds at least two entries. On
                        // a one-door controller, a Door2 profile is therefore left out of the kept
                        // set and gets removed.
                        if (hasDoor2 && _doors.Length >= 2) { levelsToKeep.Add("Access_Level_" + level.AccessLevelID.ToString() + "_Door2"); }
                    }

                }
                foreach (AccessProfile profile in accessProfiles)
                {
                    // The fixed token is never queued for removal. Matching against the kept set
                    // is exact and case-sensitive, so a profile whose token differs only in case
                    // is removed.
                    if (profile.token != "5ae2645fbb8ef92a3466b5c5dd6b4e21" && !levelsToKeep.Contains(profile.token))
                    {
                        profilesToRemove.Add(profile.token);
                    }
                }
                // The remove call is skipped when nothing is queued.
                if (profilesToRemove.Count > 0)
                {
                    _pacsAxisService.RemoveAccessProfile(profilesToRemove.ToArray<string>());
                }
            }
            catch (Exception ex)
            {
                // A failure in any step is logged, and the method returns. Profiles removed before
                // the failure stay removed.
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "ClearAccessLevels()", ex);
            }
        }

        /// <summary>
        /// Takes the same steps as ClearAccessLevels through the legacy client. Door tokens are
        /// resolved with the legacy helpers, and the two-door check reads _doorsLegacy.
        /// </summary>
        private void ClearAccessLevelsLegacy(List<AxisAccessLevel> acl)
        {
            try
            {
                PACSServiceLegacy.AccessProfile[] accessProfiles;
                _pacsServiceLegacy.GetAccessProfileList(null, null, out accessProfiles);
                List<string> profilesToRemove = new List<string>();
                List<string> levelsToKeep = new List<string>();
                bool hasDoor1 = false;
                bool hasDoor2 = false;
                foreach (AxisAccessLevel level in acl)
                {
                    Dictionary<ushort, List<ushort>> timeAnddoors = level.TimeAndDoors;

                    foreach (ushort time in timeAnddoors.Keys)
                    {
                        hasDoor1 = false;
                        hasDoor2 = false;
                        foreach (ushort doorid in timeAnddoors[time])
                        {
                            string token = PointIDToTokenLegacy(doorid, TokenType.Door, TokenType.Door);
                            int temp = TokenToIDLegacy(token, TokenType.DoorToken);
                            if (temp == 0) { hasDoor1 = true; }
                            else if (temp == 1) { hasDoor2 = true; }
                        }
                        if (hasDoor1) { levelsToKeep.Add("Access_Level_" + level.AccessLevelID.ToString() + "_Door1"); }
                        if (hasDoor2 && _doorsLegacy.Length >= 2) { levelsToKeep.Add("Access_Level_" + level.AccessLevelID.ToString() + "_Door2"); }
                    }

                }
                foreach (PACSServiceLegacy.AccessProfile profile in accessProfiles)
                {
                    if (profile.token != "5ae2645fbb8ef92a3466b5c5dd6b4e21" && !levelsToKeep.Contains(profile.token))
                    {
                        profilesToRemove.Add(profile.token);
                    }
                }
                if (profilesToRemove.Count > 0)
                {
                    _pacsServiceLegacy.RemoveAccessProfile(profilesToRemove.ToArray<string>());
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "ClearAccessLevels()", ex);
            }
        }
        /// <summary>
        /// Returns true for the exact base token or for any token that begins with the base
        /// followed by "_Door", using ordinal comparison. For base "Access_Level_7" it matches
        /// "Access_Level_7" and "Access_Level_7_Door2", but not "Access_Level_70", because "_Door"
        /// must come straight after the ID. A null token gives false.
        /// </summary>
        private static bool IsAccessLevelToken(string token, string accessLevelToken)
        {
            return token != null && (token == accessLevelToken || token.StartsWith(accessLevelToken + "_Door", StringComparison.Ordinal));
        }
        /// <summary>
        /// Deletes every profile belonging to one access level, then strips those profiles from
        /// each credential that lists them. The rewritten credentials are sent in one call once
        /// paging has finished.
        /// </summary>
        protected void RemoveAccessLevel(ushort accessLevelID)
        {
            try
            {
                Credential[] credentials;
                List<Credential> credentialsToChange = new List<Credential>();
                string accessLevelToken = "Access_Level_" + accessLevelID.ToString();
                string nextElementToken = string.Empty;
                // The profiles are removed first, and credentials that still name them are then
                // rewritten. The base token has no door suffix, for example "Access_Level_7";
                // profiles with a door suffix such as "Access_Level_7_Door1" are matched too.
                AccessProfile[] accessProfiles;
                _pacsAxisService.GetAccessProfileList(null, null, out accessProfiles);
                // Tokens are collected through IsAccessLevelToken, so both the base token and all
                // door-suffixed tokens for this level are removed in a single call. Nothing is
                // sent when none match.
                string[] profileTokens = accessProfiles.Select(p => p.token).Where(t => IsAccessLevelToken(t, accessLevelToken)).ToArray();
                if (profileTokens.Length > 0) { _pacsAxisService.RemoveAccessProfile(profileTokens); }
                do
                {
                    // Credentials are read in pages of up to 500. The returned token is passed
                    // back as the start point for the next page, and the loop ends once the
                    // service returns null or an empty string.
                    nextElementToken = _pacsAxisService.GetCredentialList(500, nextElementToken, out credentials);
                    foreach (Credential cred in credentials)
                    {
                        // A copy of the credential's profile list is edited, so entries can be
                        // removed before it is assigned back. A null list leaves the copy empty,
                        // so that credential is never changed.
                        List<CredentialAccessProfile> newCap = new List<CredentialAccessProfile>();
                        if (cred.CredentialAccessProfile != null)
                        {
                            newCap.AddRange(cred.CredentialAccessProfile);
                        }
                        CredentialAccessProfile profileToRemove = null;
                        // Every matching entry is removed. A credential is sent back only
                        // if it held the profile.
                        foreach (CredentialAccessProfile profile in newCap)
                        {
                            if (IsAccessLevelToken(profile.AccessProfile, accessLevelToken))
                            {
                                profileToRemove = profile;
                                break;
                            }
                        }
                        if (profileToRemove != null)
                        {
                            // Every entry for this level is dropped, for example both the "_Door1"
                            // and the "_Door2" entry for level 7.
                            newCap.RemoveAll(p => IsAccessLevelToken(p.AccessProfile, accessLevelToken));
                            cred.CredentialAccessProfile = newCap.ToArray();
                            credentialsToChange.Add(cred);
                        }
                    }
                }
                while (nextElementToken != string.Empty && nextElementToken != null);
                // The changed credentials are written only after all pages have been read. If an
                // exception stops the paging, the profiles are already gone and no credential is
                // rewritten.
                if (credentialsToChange.Count > 0)
                {
                    _pacsAxisService.SetCredential(credentialsToChange.ToArray<Credential>());
                }
            }
            catch (Exception ex)
            {
                // The exception is logged with the controller's address, and nothing is rethrown
                // to the caller.
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "RemoveAccessLevel()", ex);
            }
        }
        /// <summary>
        /// Takes the same steps as RemoveAccessLevel through the legacy PACS client and the legacy
        /// credential and profile types.
        /// </summary>
        protected void RemoveAccessLevelLegacy(ushort accessLevelID)
        {
            try
            {
                PACSServiceLegacy.Credential[] credentials;
                List<PACSServiceLegacy.Credential> credentialsToChange = new List<PACSServiceLegacy.Credential>();
                string accessLevelToken = "Access_Level_" + accessLevelID.ToString();
                string nextElementToken = string.Empty;
                PACSServiceLegacy.AccessProfile[] accessProfiles;
                _pacsServiceLegacy.GetAccessProfileList(null, null, out accessProfiles);
                string[] profileTokens = accessProfiles.Select(p => p.token).Where(t => IsAccessLevelToken(t, accessLevelToken)).ToArray();
                if (profileTokens.Length > 0) { _pacsServiceLegacy.RemoveAccessProfile(profileTokens); }
                do
                {
                    nextElementToken = _pacsServiceLegacy.GetCredentialList(500, nextElementToken, out credentials);
                    foreach (PACSServiceLegacy.Credential cred in credentials)
                    {
                        List<PACSServiceLegacy.CredentialAccessProfile> newCap = new List<PACSServiceLegacy.CredentialAccessProfile>();
                        if (cred.CredentialAccessProfile != null)
                        {
                            newCap.AddRange(cred.CredentialAccessProfile);
                        }
                        PACSServiceLegacy.CredentialAccessProfile profileToRemove = null;
                        // Every matching entry is removed. A credential is sent back only
                        // if it held the profile.
                        foreach (PACSServiceLegacy.CredentialAccessProfile profile in newCap)
                        {
                            if (IsAccessLevelToken(profile.AccessProfile, accessLevelToken))
                            {
                                profileToRemove = profile;
                                break;
                            }
                        }
                        if (profileToRemove != null)
                        {
                            newCap.RemoveAll(p => IsAccessLevelToken(p.AccessProfile, accessLevelToken));
                            cred.CredentialAccessProfile = newCap.ToArray();
                            credentialsToChange.Add(cred);
                        }
                    }
                }
                while (nextElementToken != string.Empty && nextElementToken != null);
                if (credentialsToChange.Count > 0)
                {
                    _pacsServiceLegacy.SetCredential(credentialsToChange.ToArray<PACSServiceLegacy.Credential>());
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "RemoveAccessLevel()", ex);
            }
        }
        /// <summary>
        /// Turns each host time schedule into a device schedule of iCalendar text. It also adds the
        /// holiday companion schedules the device lacks, and sends everything in one SetSchedule
        /// call. Success needs every queued token to come back from that call. The method then
        /// raises an event carrying an SE064 result on success or an SE065 result on failure.
        /// </summary>
        protected override void AddOrModifyTimeschedule(List<ISTimeSchedule> timeSchedules)
        {
            StringBuilder sb = new StringBuilder();
            List<Schedule> schedulesToChange = new List<Schedule>();
            List<string> scheduleTokens = new List<string>();
            bool success = true;
            Schedule schedule;
            try
            {
                Schedule[] currentSchedules;
                // The current schedules are read once, only to decide which holiday companions
                // already exist.
                _scheduleService.GetScheduleList(null, null, out currentSchedules);
                foreach (ISTimeSchedule timeSchedule in timeSchedules)
                {
                    schedule = new Schedule();
                    // The name and description are passed through TruncateToLength(63) before
                    // being sent.
                    schedule.Name = timeSchedule.Name.TruncateToLength(63);
                    schedule.Description = timeSchedule.Description.TruncateToLength(63);
                    schedule.ExceptionScheduleDefinition = string.Empty;
                    // The main token is "time_schedule_" plus the schedule ID, so ID 12 gives
                    // "time_schedule_12". DeleteTimeSchedule builds the same form, so the two must
                    // change together.
                    schedule.token = "time_schedule_" + timeSchedule.ScheduleID.ToString();
                    // The calendar header is followed by the twelve intervals, each rendered by
                    // BuildICalendar with its index 1 to 12, and then by the closing line. The
                    // main schedule always carries an empty exception definition.
                    sb.Append("BEGIN:VCALENDAR\n");
                    sb.Append("PRODID:\n");
                    sb.Append("VERSION:2.0\n");

                    sb.Append(BuildICalendar(timeSchedule.Interval1, 1));
                    sb.Append(BuildICalendar(timeSchedule.Interval2, 2));
                    sb.Append(BuildICalendar(timeSchedule.Interval3, 3));
                    sb.Append(BuildICalendar(timeSchedule.Interval4, 4));
                    sb.Append(BuildICalendar(timeSchedule.Interval5, 5));
                    sb.Append(BuildICalendar(timeSchedule.Interval6, 6));
                    sb.Append(BuildICalendar(timeSchedule.Interval7, 7));
                    sb.Append(BuildICalendar(timeSchedule.Interval8, 8));
                    sb.Append(BuildICalendar(timeSchedule.Interval9, 9));
                    sb.Append(BuildICalendar(timeSchedule.Interval10, 10));
                    sb.Append(BuildICalendar(timeSchedule.Interval11, 11));
                    sb.Append(BuildICalendar(timeSchedule.Interval12, 12));

                    sb.Append("END:VCALENDAR\n");
                    schedule.ScheduleDefinition = sb.ToString();
                    schedulesToChange.Add(schedule);
                    // The same builder is reused for every schedule. Without this clear, the next
                    // schedule's text would begin with this one's calendar.
                    sb.Clear();
                    scheduleTokens.Add(schedule.token);

                    #region HolidaySchedule
                    // The additive holiday companion is queued only when the device lacks it, so
                    // an existing one is never overwritten on a modify. A new one holds an empty
                    // calendar in ScheduleDefinition.
                    if (!currentSchedules.Any(t => t.token == "holiday_additive_time_schedule_" + timeSchedule.ScheduleID.ToString()))
                    {
                        schedule = new Schedule();
                        schedule.Name = (timeSchedule.Name + " Holiday Additive Schedule").TruncateToLength(63);
                        schedule.Description = timeSchedule.Description.TruncateToLength(63);
                        schedule.token = "holiday_additive_time_schedule_" + timeSchedule.ScheduleID.ToString();
                        sb.Append("BEGIN:VCALENDAR\n");
                        sb.Append("PRODID:\n");
                        sb.Append("VERSION:2.0\n");
                        sb.Append("END:VCALENDAR\n");
                        schedule.ExceptionScheduleDefinition = string.Empty;
                        schedule.ScheduleDefinition = sb.ToString();
                        schedulesToChange.Add(schedule);
                        sb.Clear();
                        scheduleTokens.Add(schedule.token);
                    }

                    // The holiday companion is the mirror of the additive one: its empty calendar
                    // goes in ExceptionScheduleDefinition, and ScheduleDefinition stays empty. It
                    // too is queued only when missing.
                    if (!currentSchedules.Any(t => t.token == "holiday_time_schedule_" + timeSchedule.ScheduleID.ToString()))
                    {
                        schedule = new Schedule();
                        schedule.Name = (timeSchedule.Name + " Holiday Schedule").TruncateToLength(63);
                        schedule.Description = timeSchedule.Description.TruncateToLength(63);
                        schedule.token = "holiday_time_schedule_" + timeSchedule.ScheduleID.ToString();
                        sb.Append("BEGIN:VCALENDAR\n");
                        sb.Append("PRODID:\n");
                        sb.Append("VERSION:2.0\n");
                        sb.Append("END:VCALENDAR\n");
                        schedule.ExceptionScheduleDefinition = sb.ToString();
                        schedule.ScheduleDefinition = string.Empty;
                        schedulesToChange.Add(schedule);
                        sb.Clear();
                        scheduleTokens.Add(schedule.token);
                    }
                    #endregion

                }
                // All main and companion schedules go out in one call. A single queued token
                // missing from the returned list marks the whole batch as failed.
                string[] modifiedSchedules = _scheduleService.SetSchedule(schedulesToChange.ToArray());
                foreach (string token in scheduleTokens)
                {
                    if (!modifiedSchedules.Contains(token))
                    {
                        success = false;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception anywhere above also yields the failure result, so the event below
                // is still raised.
                success = false;
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "AddOrModifyTimeschedule()", ex);
            }
            ISMessage message = new ISMessage();
            message.ControllerID = _controllerID;
            message.CommandType = ISCommandType.Modify;
            message.IPAddress = this.Address;
            message.PointType = ISPoint.Controller;
            string dateString = string.Empty;
            // With UseServerTime, the timestamp is the server's local time in the "MMM dd, yyyy
            // HH:mm:ss" pattern, with two spaces before the hour. Otherwise the current UTC time
            // is converted with the controller's POSIX time zone string and DST flag.
            dateString = this.UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
            if (success)
            {
                
                // Each result is stored under a fresh GUID key. The text has the form
                // "SE064|<time>|<controller ID>|CONTROLLER||0", with the fields separated by "|".
                message.results.Add(Guid.NewGuid().ToString(), "SE064|" + dateString + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            else
            {
                // The failure text has the same layout and differs only in its SE065 code.
                message.results.Add(Guid.NewGuid().ToString(), "SE065|" + dateString + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            // The event is raised on both success and failure, so the host receives a result for
            // every call.
            EventAvailable(this, new ISMessageArgs() { message = message });
        }
        /// <summary>
        /// Takes the same steps as AddOrModifyTimeschedule through the legacy schedule client and
        /// the legacy Schedule type. It builds the same tokens, iCalendar text, holiday companions
        /// and SE064/SE065 result.
        /// </summary>
        protected void AddOrModifyTimescheduleLegacy(List<ISTimeSchedule> timeSchedules)
        {
            StringBuilder sb = new StringBuilder();
            List<ScheduleServiceLegacy.Schedule> schedulesToChange = new List<ScheduleServiceLegacy.Schedule>();
            List<string> scheduleTokens = new List<string>();
            bool success = true;
            ScheduleServiceLegacy.Schedule schedule;
            try
            {
                ScheduleServiceLegacy.Schedule[] currentSchedules;
                _scheduleServiceLegacy.GetScheduleList(null, null, out currentSchedules);
                foreach (ISTimeSchedule timeSchedule in timeSchedules)
                {
                    schedule = new ScheduleServiceLegacy.Schedule();
                    schedule.Name = timeSchedule.Name.TruncateToLength(63);
                    schedule.Description = timeSchedule.Description.TruncateToLength(63);
                    schedule.ExceptionScheduleDefinition = string.Empty;
                    schedule.token = "time_schedule_" + timeSchedule.ScheduleID.ToString();
                    sb.Append("BEGIN:VCALENDAR\n");
                    sb.Append("PRODID:\n");
                    sb.Append("VERSION:2.0\n");

                    sb.Append(BuildICalendar(timeSchedule.Interval1, 1));
                    sb.Append(BuildICalendar(timeSchedule.Interval2, 2));
                    sb.Append(BuildICalendar(timeSchedule.Interval3, 3));
                    sb.Append(BuildICalendar(timeSchedule.Interval4, 4));
                    sb.Append(BuildICalendar(timeSchedule.Interval5, 5));
                    sb.Append(BuildICalendar(timeSchedule.Interval6, 6));
                    sb.Append(BuildICalendar(timeSchedule.Interval7, 7));
                    sb.Append(BuildICalendar(timeSchedule.Interval8, 8));
                    sb.Append(BuildICalendar(timeSchedule.Interval9, 9));
                    sb.Append(BuildICalendar(timeSchedule.Interval10, 10));
                    sb.Append(BuildICalendar(timeSchedule.Interval11, 11));
                    sb.Append(BuildICalendar(timeSchedule.Interval12, 12));

                    sb.Append("END:VCALENDAR\n");
                    schedule.ScheduleDefinition = sb.ToString();
                    schedulesToChange.Add(schedule);
                    sb.Clear();
                    scheduleTokens.Add(schedule.token);

                    #region HolidaySchedule
                    if (!currentSchedules.Any(t => t.token == "holiday_additive_time_schedule_" + timeSchedule.ScheduleID.ToString()))
                    {
                        schedule = new ScheduleServiceLegacy.Schedule();
                        schedule.Name = (timeSchedule.Name + " Holiday Additive Schedule").TruncateToLength(63);
                        schedule.Description = timeSchedule.Description.TruncateToLength(63);
                        schedule.token = "holiday_additive_time_schedule_" + timeSchedule.ScheduleID.ToString();
                        sb.Append("BEGIN:VCALENDAR\n");
                        sb.Append("PRODID:\n");
                        sb.Append("VERSION:2.0\n");
                        sb.Append("END:VCALENDAR\n");
                        schedule.ExceptionScheduleDefinition = string.Empty;
                        schedule.ScheduleDefinition = sb.ToString();
                        schedulesToChange.Add(schedule);
                        sb.Clear();
                        scheduleTokens.Add(schedule.token);
                    }

                    if (!currentSchedules.Any(t => t.token == "holiday_time_schedule_" + timeSchedule.ScheduleID.ToString()))
                    {
                        schedule = new ScheduleServiceLegacy.Schedule();
                        schedule.Name = (timeSchedule.Name + " Holiday Schedule").TruncateToLength(63);
                        schedule.Description = timeSchedule.Description.TruncateToLength(63);
                        schedule.token = "holiday_time_schedule_" + timeSchedule.ScheduleID.ToString();
                        sb.Append("BEGIN:VCALENDAR\n");
                        sb.Append("PRODID:\n");
                        sb.Append("VERSION:2.0\n");
                        sb.Append("END:VCALENDAR\n");
                        schedule.ExceptionScheduleDefinition = sb.ToString();
                        schedule.ScheduleDefinition = string.Empty;
                        schedulesToChange.Add(schedule);
                        sb.Clear();
                        scheduleTokens.Add(schedule.token);
                    }
                    #endregion

                }
                string[] modifiedSchedules = _scheduleServiceLegacy.SetSchedule(schedulesToChange.ToArray());
                foreach (string token in scheduleTokens)
                {
                    if (!modifiedSchedules.Contains(token))
                    {
                        success = false;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "AddOrModifyTimeschedule()", ex);
            }
            ISMessage message = new ISMessage();
            message.ControllerID = _controllerID;
            message.CommandType = ISCommandType.Modify;
            message.IPAddress = this.Address;
            message.PointType = ISPoint.Controller;
            string dateString = string.Empty;
            dateString = this.UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
            if (success)
            {

                message.results.Add(Guid.NewGuid().ToString(), "SE064|" + dateString + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            else
            {
                message.results.Add(Guid.NewGuid().ToString(), "SE065|" + dateString + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            EventAvailable(this, new ISMessageArgs() { message = message });

        }
        /// <summary>
        /// Removes the main "time_schedule_&lt;id&gt;" schedule for each input in one call. The
        /// holiday companions are not part of the list.
        /// </summary>
        protected override void DeleteTimeSchedule(ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            List<string> toDelete = new List<string>();
            foreach (ISTimeSchedule timeSchedule in timeSchedules)
            {
                toDelete.Add("time_schedule_" + timeSchedule.ScheduleID.ToString());
            }
            try
            {
                // A failed removal is logged and does not stop the result message below from being
                // built.
                _scheduleService.RemoveSchedule(toDelete.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "DeleteTimeSchedule()", ex);
            }
            ISMessage message = new ISMessage();
            message.ControllerID = _controllerID;
            message.CommandType = ISCommandType.Delete;
            message.IPAddress = this.Address;
            message.PointType = ISPoint.Controller;
            // This result always uses the SE064 code and the server's local time, whatever the
            // removal outcome and the UseServerTime setting.
            message.results.Add(Guid.NewGuid().ToString(), "SE064|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER||0");
        }
        /// <summary>
        /// Takes the same steps as DeleteTimeSchedule through the legacy schedule client.
        /// </summary>
        protected void DeleteTimeScheduleLegacy(ushort pointID, List<ISTimeSchedule> timeSchedules)
        {
            List<string> toDelete = new List<string>();
            foreach (ISTimeSchedule timeSchedule in timeSchedules)
            {
                toDelete.Add("time_schedule_" + timeSchedule.ScheduleID.ToString());
            }
            try
            {
                _scheduleServiceLegacy.RemoveSchedule(toDelete.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "DeleteTimeSchedule()", ex);
            }
            ISMessage message = new ISMessage();
            message.ControllerID = _controllerID;
            message.CommandType = ISCommandType.Delete;
            message.IPAddress = this.Address;
            message.PointType = ISPoint.Controller;
            message.results.Add(Guid.NewGuid().ToString(), "SE064|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER||0");
        }
        /// <summary>
        /// Removes every schedule on the device except "standard_always", including all main and
        /// holiday companion schedules, in one call.
        /// </summary>
        protected void ClearTimeSchedule()
        {
            try
            {
                Schedule[] currentSchedules;
                List<string> toDelete = new List<string>();
                _scheduleService.GetScheduleList(null, null, out currentSchedules);
                foreach (Schedule schedule in currentSchedules)
                {
                    if (schedule.token != "standard_always")
                    {
                        toDelete.Add(schedule.token);
                    }
                }
                // Unlike the profile clear, this remove call is made even when the list is empty.
                _scheduleService.RemoveSchedule(toDelete.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "ClearTimeSchedule()", ex);
            }
        }
        /// <summary>
        /// Takes the same steps as ClearTimeSchedule through the legacy schedule client, and also
        /// keeps "standard_always".
        /// </summary>
        protected void ClearTimeScheduleLegacy()
        {
            try
            {
                ScheduleServiceLegacy.Schedule[] currentSchedules;
                List<string> toDelete = new List<string>();
                _scheduleServiceLegacy.GetScheduleList(null, null, out currentSchedules);
                foreach (ScheduleServiceLegacy.Schedule schedule in currentSchedules)
                {
                    if (schedule.token != "standard_always")
                    {
                        toDelete.Add(schedule.token);
                    }
                }
                _scheduleServiceLegacy.RemoveSchedule(toDelete.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + this.Address, "ClearTimeScheduleLegacy()", ex);
            }
        }

    }
}
