/*
 * Sends holiday schedules and reader modes to a door controller through its schedule, door-control
 * and access-point web services. The two schedule methods share one path, one using the current
 * schedule service and the other the legacy one. For each holiday schedule that already exists on
 * the device, they build an iCalendar exception (subtractive) schedule from its items and an
 * additive schedule of whole-day items. They then send every schedule in one SetSchedule call and
 * always raise an SE066 or SE067 status event. ChangeReaderMode turns a reader point into door and
 * ID point tokens, then either unlocks the door or locks it and rewrites the matching access
 * point's authentication profiles, adding REX when that access point has a REX device.
 */
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using AxisInterface.DoorControlService;
using System.Net;
using AxisInterface.PACSAxisService;

namespace AxisInterface
{
    using DateTime = System.DateTime;

    internal partial class AxisController : WebAccessControlController
    {
        #region Schedules  

        /// <summary>
        /// This creates the Additive and Subtractive Exception Schedules
        /// And adds them to the Schedule Service.
        /// These Schedules allow a holiday schedule to be created
        /// </summary>
        /// <param name="schedules">Holiday Schedules to be created.</param>
        private void AddSubtractiveSchedule(List<AxisSubtractiveSchedule> schedules)
        {
            // sSched collects every Schedule for the single SetSchedule call at the end. tokens
            // records their tokens in the same order so the service's reply can be checked against
            // them.
            var sSched = new List<ScheduleService.Schedule>();
            // sStringBuilder holds the exception (subtractive) calendar and aStringBuilder the
            // additive one; both are cleared after each holiday schedule so text never carries
            // into the next one.
            var sStringBuilder = new System.Text.StringBuilder();
            var aStringBuilder = new System.Text.StringBuilder();
            var tokens = new List<string>();
            // aSchedule is created once per call and is not cleared inside the loop, so each
            // additive calendar lists the whole-day items of every holiday schedule handled so far
            // in this call, not only the current one.
            var aSchedule = new List<AxisScheduleItem> { };

            var currentSchedules = new ScheduleService.Schedule[0];
            // success starts true and turns false on any exception or on any sent token missing
            // from the reply; if nothing is sent it stays true and the success event is still
            // raised.
            bool success = true;

            try
            {
                // Both filter arguments are null; the fetched list is used only to decide which
                // holiday schedules already exist on the device.
                _scheduleService.GetScheduleList(null, null, out currentSchedules);

                foreach (var sSchedule in schedules)
                {
                    // A holiday schedule is processed only when the device already has a schedule
                    // with its subtractive token; for example ScheduleID 7 needs an existing
                    // holiday_time_schedule_7, and IDs without one are skipped without anything
                    // being created.
                    if (!currentSchedules.Any(t => t.token == "holiday_time_schedule_" + sSchedule.ScheduleID.ToString()))
                                continue;
                            
                    #region Subtractive Schedule

                    ScheduleService.Schedule sTemp = new ScheduleService.Schedule();
                    // The ScheduleID is embedded in both the name and the description, and each
                    // text goes through TruncateToLength(63).
                    sTemp.Name = $"Holiday Exclusion Time Schedule {sSchedule.ScheduleID}".TruncateToLength(63);
                    sTemp.Description = $"SubtractiveSchedule_{sSchedule.ScheduleID}".TruncateToLength(63);

                    

                    // The exception calendar is a minimal iCalendar document: header lines, one
                    // VEVENT per item, then END:VCALENDAR, with every line ended by a bare
                    // newline.
                    sStringBuilder.Append("BEGIN:VCALENDAR\n");
                    sStringBuilder.Append("PRODID:\n");
                    sStringBuilder.Append("VERSION:2.0\n");
                    foreach (var item in sSchedule.ScheduleItem)
                    {
                        sStringBuilder.Append("BEGIN:VEVENT\n");
                        // DTSTART and DTEND keep the item's exact time of day, with no zone
                        // suffix; a start at 08:30:00 is written as the date followed by T083000.
                        sStringBuilder.Append("DTSTART:" + item.Start.ToString("yyyyMMddTHHmmss") + "\n");
                        sStringBuilder.Append("DTEND:" + item.Stop.ToString("yyyyMMddTHHmmss") + "\n");

                        var temp = new AxisScheduleItem();
                        // The additive copy widens the item to whole days: Start moves to 00:00:00
                        // of its first day and Stop to 23:59:59 of its last, so an 08:00 to 17:00
                        // item becomes 00:00:00 to 23:59:59.
                        temp.Start = new DateTime(item.Start.Year, item.Start.Month, item.Start.Day, 0, 0, 0);
                        temp.Stop = new DateTime(item.Stop.Year, item.Stop.Month, item.Stop.Day, 23, 59, 59);
                        temp.IsOneTime = item.IsOneTime;
                        temp.Monday = item.Monday;
                        temp.Tuesday = item.Tuesday;
                        temp.Wedensday = item.Wedensday;
                        temp.Thursday = item.Thursday;
                        temp.Friday = item.Friday;
                        temp.Saturday = item.Saturday;
                        temp.Sunday = item.Sunday;

                        // Contains uses AxisScheduleItem's own equality to keep a matching item
                        // from being listed twice.
                        if (!aSchedule.Contains(temp))
                        {
                            aSchedule.Add(temp);
                        }

                        // RR becomes the BYDAY value: the selected days in Monday-to-Sunday order
                        // joined by commas, so Monday, Wednesday and Friday give MO,WE,FR.
                        string RR = string.Empty;
                        
                        // One-time items get no RRULE and so cover only the span between DTSTART
                        // and DTEND; recurring items repeat weekly on the days in RR.
                        if (!item.IsOneTime)
                        {
                            if (item.Monday)
                            {
                                // Monday comes first in the order, so it assigns rather than
                                // appends; each later day adds a leading comma only when RR
                                // already holds a day.
                                RR = "MO";
                            }
                            if (item.Tuesday)
                            {
                                RR += RR.Equals(string.Empty) ? "TU" : ",TU";
                            }
                            if (item.Wedensday)
                            {
                                RR += RR.Equals(string.Empty) ? "WE" : ",WE";
                            }
                            if (item.Thursday)
                            {
                                RR += RR.Equals(string.Empty) ? "TH" : ",TH";
                            }
                            if (item.Friday)
                            {
                                RR += RR.Equals(string.Empty) ? "FR" : ",FR";
                            }
                            if (item.Saturday)
                            {
                                RR += RR.Equals(string.Empty) ? "SA" : ",SA";
                            }
                            if (item.Sunday)
                            {
                                RR += RR.Equals(string.Empty) ? "SU" : ",SU";
                            }

                            // A recurring item with no day flags set still gets this line, with an
                            // empty BYDAY value.
                            sStringBuilder.Append("RRULE:FREQ=WEEKLY;BYDAY=");
                            sStringBuilder.Append(RR);
                            sStringBuilder.Append("\n");
                        }

                        sStringBuilder.Append("END:VEVENT\n");
                    }
                    sStringBuilder.Append("END:VCALENDAR\n");

                    // The subtractive schedule carries only an exception definition, with an empty
                    // regular definition. It reuses the token checked above, so it targets the
                    // schedule that already exists on the device.
                    sTemp.ScheduleDefinition = string.Empty;
                    sTemp.ExceptionScheduleDefinition = sStringBuilder.ToString();
                    sTemp.token = "holiday_time_schedule_" + sSchedule.ScheduleID.ToString();

                    sStringBuilder.Clear();

                    #endregion Subtractive Schedule

                    // Schedules are added in pairs, subtractive first, for each holiday schedule
                    // that passed the existence check.
                    sSched.Add(sTemp);
                    tokens.Add(sTemp.token);

                    #region Additive Schedule

                    // sTemp is pointed at a fresh object; the subtractive schedule already in
                    // sSched keeps its values.
                    sTemp = new ScheduleService.Schedule();

                    sTemp.Name = $"Holiday Additive Time Schedule {sSchedule.ScheduleID}".TruncateToLength(63);
                    sTemp.Description = $"AdditiveSchedule_{sSchedule.ScheduleID}".TruncateToLength(63);

                    aStringBuilder.Append("BEGIN:VCALENDAR\n");
                    aStringBuilder.Append("PRODID:\n");
                    aStringBuilder.Append("VERSION:2.0\n");
                    // This loops over the accumulated whole-day items, not sSchedule.ScheduleItem,
                    // so every DTSTART here ends in T000000 and every DTEND in T235959.
                    foreach (var item in aSchedule)
                    {
                        aStringBuilder.Append("BEGIN:VEVENT\n");
                        aStringBuilder.Append("DTSTART:" + item.Start.ToString("yyyyMMddTHHmmss") + "\n");
                        aStringBuilder.Append("DTEND:" + item.Stop.ToString("yyyyMMddTHHmmss") + "\n");

                            // Same weekday-to-BYDAY build as for the subtractive calendar, applied
                            // to the widened item.
                            var RR = string.Empty;

                            if (!item.IsOneTime)
                            {
                            if (item.Monday)
                            {
                                RR = "MO";
                            }
                            if (item.Tuesday)
                            {
                                RR += RR.Equals(string.Empty) ? "TU" : ",TU";
                            }
                            if (item.Wedensday)
                            {
                                RR += RR.Equals(string.Empty) ? "WE" : ",WE";
                            }
                            if (item.Thursday)
                            {
                                RR += RR.Equals(string.Empty) ? "TH" : ",TH";
                            }
                            if (item.Friday)
                            {
                                RR += RR.Equals(string.Empty) ? "FR" : ",FR";
                            }
                            if (item.Saturday)
                            {
                                RR += RR.Equals(string.Empty) ? "SA" : ",SA";
                            }
                            if (item.Sunday)
                            {
                                RR += RR.Equals(string.Empty) ? "SU" : ",SU";
                            }

                            aStringBuilder.Append("RRULE:FREQ=WEEKLY;BYDAY=");
                            aStringBuilder.Append(RR);
                            aStringBuilder.Append("\n");
                        }

                        aStringBuilder.Append("END:VEVENT\n");
                    }
                    aStringBuilder.Append("END:VCALENDAR\n");

                    // The additive schedule is the reverse of the subtractive one: its calendar
                    // goes in ScheduleDefinition and the exception definition is empty.
                    sTemp.ScheduleDefinition = aStringBuilder.ToString();
                    sTemp.ExceptionScheduleDefinition = string.Empty;
                    // The token uses the holiday_additive_time_schedule_ prefix with the same ID,
                    // e.g. holiday_additive_time_schedule_7, and unlike the subtractive token it
                    // is not required to exist beforehand.
                    sTemp.token = "holiday_additive_time_schedule_" + sSchedule.ScheduleID.ToString();

                    aStringBuilder.Clear();
                    #endregion Additive Schedule


                    sSched.Add(sTemp);
                    tokens.Add(sTemp.token);
                }


                // The service is called only when at least one pair was built, and all pairs go in
                // one request.
                if (sSched.Count > 0)
                {
                    // SetSchedule's returned tokens are compared against every token sent; the
                    // first one missing from the reply marks the whole call as failed and ends the
                    // check.
                    var result = new List<string>(_scheduleService.SetSchedule(sSched.ToArray()));
                    foreach (var s in tokens)
                        if (!result.Contains(s))
                        {
                            success = false;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // An exception from the list fetch, the calendar build or SetSchedule is logged
                // and turned into the failure event rather than rethrown.
                Logger.Instance.LogException(ISLoggingLevel.Simple, "Controller " + Address, "AddSubtractiveSchedule()", ex);
                success = false;
            }

            // The status message is built and raised on every path, whether or not anything was
            // sent, and addresses the site point of this controller.
            var message = new ISMessage { ControllerID = _controllerID, CommandType = ISCommandType.UpdateProperty, IPAddress = Address, PointType = ISPoint.Site };
            // With UseServerTime, the host's local clock is formatted as month, day, year and
            // 24-hour time, with two spaces before the time. Otherwise UTC now is converted by
            // ISTimeZone using this controller's POSIX zone string and DST setting.
            var timestamp = UseServerTime ? System.DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, System.DateTime.UtcNow, DSTEnabled);
            // The payload is pipe-separated: SE066 on success or SE067 on failure, then the
            // timestamp, the controller ID, CONTROLLER, an empty field and 0.
            var data = success ? "SE066|" + timestamp + $"|{_controllerID}|CONTROLLER||0" : "SE067|" + timestamp + $"|{_controllerID}|CONTROLLER||0";
            // A new GUID keys the single result entry, so repeated calls never share a key.
            message.results.Add(Guid.NewGuid().ToString(), data);
            EventAvailable(this, new ISMessageArgs { message = message });
        }

        /// <summary>
        /// This creates the Additive and Subtractive Exception Schedules
        /// And adds them to the Schedule Service.
        /// These Schedules allow a holiday schedule to be created
        /// </summary>
        /// <param name="schedules">Holiday Schedules to be created.</param>
        private void AddSubtractiveScheduleLegacy(List<AxisSubtractiveSchedule> schedules)
        {
            // Follows AddSubtractiveSchedule step for step but uses the legacy schedule service
            // client and its Schedule type; the token rules, calendar layout and status event are
            // the same.
            var sSched = new List<ScheduleServiceLegacy.Schedule>();
            var sStringBuilder = new System.Text.StringBuilder();
            var aStringBuilder = new System.Text.StringBuilder();
            var tokens = new List<string>();
            // As in the other method, aSchedule spans all holiday schedules in the call, so later
            // additive calendars include earlier schedules' items.
            var aSchedule = new List<AxisScheduleItem> { };

            var currentSchedules = new ScheduleServiceLegacy.Schedule[0];
            bool success = true;

            try
            {
                // The existence check uses the legacy service's list, so only schedules already
                // present there are updated.
                _scheduleServiceLegacy.GetScheduleList(null, null, out currentSchedules);

                foreach (var sSchedule in schedules)
                {
                    if (!currentSchedules.Any(t => t.token == "holiday_time_schedule_" + sSchedule.ScheduleID.ToString()))
                        continue;

                    #region Subtractive Schedule

                    ScheduleServiceLegacy.Schedule sTemp = new ScheduleServiceLegacy.Schedule();
                    sTemp.Name = $"Holiday Exclusion Time Schedule {sSchedule.ScheduleID}".TruncateToLength(63);
                    sTemp.Description = $"SubtractiveSchedule_{sSchedule.ScheduleID}".TruncateToLength(63);

                    sStringBuilder.Append("BEGIN:VCALENDAR\n");
                    sStringBuilder.Append("PRODID:\n");
                    sStringBuilder.Append("VERSION:2.0\n");
                    // Each item is written to the exception calendar with its exact times and also
                    // copied, widened to whole days, into aSchedule.
                    foreach (var item in sSchedule.ScheduleItem)
                    {
                        sStringBuilder.Append("BEGIN:VEVENT\n");
                        sStringBuilder.Append("DTSTART:" + item.Start.ToString("yyyyMMddTHHmmss") + "\n");
                        sStringBuilder.Append("DTEND:" + item.Stop.ToString("yyyyMMddTHHmmss") + "\n");

                        var temp = new AxisScheduleItem();
                        temp.Start = new DateTime(item.Start.Year, item.Start.Month, item.Start.Day, 0, 0, 0);
                        temp.Stop = new DateTime(item.Stop.Year, item.Stop.Month, item.Stop.Day, 23, 59, 59);
                        temp.IsOneTime = item.IsOneTime;
                        temp.Monday = item.Monday;
                        temp.Tuesday = item.Tuesday;
                        temp.Wedensday = item.Wedensday;
                        temp.Thursday = item.Thursday;
                        temp.Friday = item.Friday;
                        temp.Saturday = item.Saturday;
                        temp.Sunday = item.Sunday;

                        if (!aSchedule.Contains(temp))
                        {
                            aSchedule.Add(temp);
                        }

                        string RR = string.Empty;

                        if (!item.IsOneTime)
                        {
                            if (item.Monday)
                            {
                                RR = "MO";
                            }
                            if (item.Tuesday)
                            {
                                RR += RR.Equals(string.Empty) ? "TU" : ",TU";
                            }
                            if (item.Wedensday)
                            {
                                RR += RR.Equals(string.Empty) ? "WE" : ",WE";
                            }
                            if (item.Thursday)
                            {
                                RR += RR.Equals(string.Empty) ? "TH" : ",TH";
                            }
                            if (item.Friday)
                            {
                                RR += RR.Equals(string.Empty) ? "FR" : ",FR";
                            }
                            if (item.Saturday)
                            {
                                RR += RR.Equals(string.Empty) ? "SA" : ",SA";
                            }
                            if (item.Sunday)
                            {
                                RR += RR.Equals(string.Empty) ? "SU" : ",SU";
                            }

                            sStringBuilder.Append("RRULE:FREQ=WEEKLY;BYDAY=");
                            sStringBuilder.Append(RR);
                            sStringBuilder.Append("\n");
                        }

                        sStringBuilder.Append("END:VEVENT\n");
                    }
                    sStringBuilder.Append("END:VCALENDAR\n");

                    sTemp.ScheduleDefinition = string.Empty;
                    sTemp.ExceptionScheduleDefinition = sStringBuilder.ToString();
                    // The subtractive token matches the one required to exist above, so the update
                    // targets that schedule.
                    sTemp.token = "holiday_time_schedule_" + sSchedule.ScheduleID.ToString();

                    sStringBuilder.Clear();

                    #endregion Subtractive Schedule

                    sSched.Add(sTemp);
                    tokens.Add(sTemp.token);

                    #region Additive Schedule

                    sTemp = new ScheduleServiceLegacy.Schedule();

                    sTemp.Name = $"Holiday Additive Time Schedule {sSchedule.ScheduleID}".TruncateToLength(63);
                    sTemp.Description = $"AdditiveSchedule_{sSchedule.ScheduleID}".TruncateToLength(63);

                    aStringBuilder.Append("BEGIN:VCALENDAR\n");
                    aStringBuilder.Append("PRODID:\n");
                    aStringBuilder.Append("VERSION:2.0\n");
                    // The additive items are again drawn from the accumulated list, not from the
                    // current schedule's items.
                    foreach (var item in aSchedule)
                    {
                        aStringBuilder.Append("BEGIN:VEVENT\n");
                        aStringBuilder.Append("DTSTART:" + item.Start.ToString("yyyyMMddTHHmmss") + "\n");
                        aStringBuilder.Append("DTEND:" + item.Stop.ToString("yyyyMMddTHHmmss") + "\n");

                        var RR = string.Empty;

                        if (!item.IsOneTime)
                        {
                            if (item.Monday)
                            {
                                RR = "MO";
                            }
                            if (item.Tuesday)
                            {
                                RR += RR.Equals(string.Empty) ? "TU" : ",TU";
                            }
                            if (item.Wedensday)
                            {
                                RR += RR.Equals(string.Empty) ? "WE" : ",WE";
                            }
                            if (item.Thursday)
                            {
                                RR += RR.Equals(string.Empty) ? "TH" : ",TH";
                            }
                            if (item.Friday)
                            {
                                RR += RR.Equals(string.Empty) ? "FR" : ",FR";
                            }
                            if (item.Saturday)
                            {
                                RR += RR.Equals(string.Empty) ? "SA" : ",SA";
                            }
                            if (item.Sunday)
                            {
                                RR += RR.Equals(string.Empty) ? "SU" : ",SU";
                            }

                            aStringBuilder.Append("RRULE:FREQ=WEEKLY;BYDAY=");
                            aStringBuilder.Append(RR);
                            aStringBuilder.Append("\n");
                        }

                        aStringBuilder.Append("END:VEVENT\n");
                    }
                    aStringBuilder.Append("END:VCALENDAR\n");

                    sTemp.ScheduleDefinition = aStringBuilder.ToString();
                    sTemp.ExceptionScheduleDefinition = string.Empty;
                    // The additive token shares the ID with the subtractive one, so both halves of
                    // a pair can be found from one ScheduleID.
                    sTemp.token = "holiday_additive_time_schedule_" + sSchedule.ScheduleID.ToString();

                    aStringBuilder.Clear();
                    #endregion Additive Schedule


                    sSched.Add(sTemp);
                    tokens.Add(sTemp.token);
                }


                if (sSched.Count > 0)
                {
                    // Success requires every sent token to come back in the legacy service's
                    // reply.
                    var result = new List<string>(_scheduleServiceLegacy.SetSchedule(sSched.ToArray()));
                    foreach (var s in tokens)
                        if (!result.Contains(s))
                        {
                            success = false;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // The log label names AddSubtractiveSchedule(), so entries from this legacy path
                // carry the same method name as the other path.
                Logger.Instance.LogException(ISLoggingLevel.Simple, "Controller " + Address, "AddSubtractiveSchedule()", ex);
                success = false;
            }

            var message = new ISMessage { ControllerID = _controllerID, CommandType = ISCommandType.UpdateProperty, IPAddress = Address, PointType = ISPoint.Site };
            var timestamp = UseServerTime ? System.DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, System.DateTime.UtcNow, DSTEnabled);
            // Same SE066/SE067 payload format as the non-legacy method.
            var data = success ? "SE066|" + timestamp + $"|{_controllerID}|CONTROLLER||0" : "SE067|" + timestamp + $"|{_controllerID}|CONTROLLER||0";
            message.results.Add(Guid.NewGuid().ToString(), data);
            EventAvailable(this, new ISMessageArgs { message = message });
        }

        #endregion Schedules

        /// <summary>
        /// Applies a reader mode to the door behind a reader point. Unlock opens the door and
        /// returns; each other listed mode locks the door and replaces the authentication profiles
        /// of the matching access point. Modes outside the listed set do nothing, and every
        /// exception is logged and swallowed.
        /// </summary>
        protected override void ChangeReaderMode(ushort pointID, ISReaderMode mode)
        {
            var token = string.Empty;
            try
            {
                // The reader point is mapped to its door token; a null or empty token means no
                // door is known for the point, and the method then does nothing.
                token = PointIDToToken(pointID, TokenType.Reader, TokenType.DoorToken);
                if (! (token is null || token == string.Empty))
                {
                    //Checks mode to unlock the door
                    switch (mode)
                    {
                        // Unlock sends only UnlockDoor and leaves the access point's
                        // authentication profiles as they are.
                        case ISReaderMode.Unlock:
                            _doorControlService.UnlockDoor(token, string.Empty, null);
                            return;
                        case ISReaderMode.CardOnlyVIP:
                        case ISReaderMode.CardAndPINorCardorVIP:
                        case ISReaderMode.CardOnly:
                        case ISReaderMode.FacilityCode:
                        case ISReaderMode.MomentaryUnlock:
                        case ISReaderMode.PINOnly:
                        case ISReaderMode.CardAndPIN:
                        case ISReaderMode.CardAndPINorCard:
                        case ISReaderMode.CardRawOnly:
                        case ISReaderMode.CardRawAndPIN:
                        case ISReaderMode.CardAndPINorPINOnly:
                            // The listed modes continue to the lock-and-reprofile steps below; any
                            // mode not listed returns without touching the door.
                            break;
                        default:
                            return;
                    }

                    // CheckAuthProfiles runs first on this path, before the door is locked and
                    // before the profile tokens are assigned.
                    CheckAuthProfiles();

                    // Lock the door.
                    _doorControlService.LockDoor(token, string.Empty, null);

                    // authProfile would stay null only through the default branch below, which no
                    // mode that reaches here takes, since each mode allowed by the first switch
                    // has its own case.
                    string[] authProfile = null;
                    // The same reader point is mapped a second time, now to its ID point token,
                    // which is matched against the access points' devices and entities.
                    var IDPointToken = PointIDToToken(pointID, TokenType.Reader, TokenType.IDPointToken);
                    AccessPoint ap = null;
                    bool hasRex = false;
                    // The search keeps the first access point that has a device with this ID
                    // point, or failing that whose Entity equals it, and the outer loop stops once
                    // one is found.
                    foreach (var accessPoint in _accessPoints)
                    {
                        foreach (var idPoint in accessPoint.IdPointDevice)
                        {
                            if (idPoint.IdPoint == IDPointToken)
                            {
                                ap = accessPoint;
                            }

                            // Inside this loop REX is only seen on devices at or after the match.
                            if (ap != null && idPoint.IdPoint.Contains("REX"))
                            {
                                hasRex = true;
                            }
                        }

                        // The Entity match is a fallback, used only when no device of this access
                        // point matched.
                        if (ap == null && accessPoint.Entity == IDPointToken)
                        {
                            ap = accessPoint;
                        }

                        if (ap != null) break;
                    }

                    // Every device of the matched access point is checked for REX, whatever its
                    // place in the list and however the point was matched.
                    if (ap != null)
                        foreach (var idPoint in ap.IdPointDevice)
                            if (idPoint.IdPoint.Contains("REX"))
                                hasRex = true;

                    //Update the reader
                    // Change reader mode.
                    switch (mode)
                    {
                        case ISReaderMode.CardOnly:
                            // CardOnly assigns no card profile here: the list is just REX when the
                            // access point has a REX device, and empty otherwise.
                            authProfile = hasRex ? new [] { AxisConstants.REX.token } : new string[0];
                            break;
                        // MomentaryUnlock sets card and raw-card profiles. UseFacilityCode selects
                        // CARD_ONLY2 over CARD_ONLY, and the same flag picks the 2 variants in the
                        // CardAndPIN, CardAndPINorCard, CardOnlyVIP and CardAndPINorCardorVIP
                        // cases.
                        case ISReaderMode.MomentaryUnlock:
                            if (UseFacilityCode)
                            {
                                authProfile = hasRex ? new string[]
                                {
                                    AxisConstants.CARD_ONLY2.token
                                    ,AxisConstants.CARD_RAW_ONLY.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_ONLY2.token
                                    ,AxisConstants.CARD_RAW_ONLY.token
                                };
                            }
                            else
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_ONLY.token
                                    ,AxisConstants.CARD_RAW_ONLY.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_ONLY.token
                                    ,AxisConstants.CARD_RAW_ONLY.token
                                };
                            }
                            break;
                        // Modes with no facility-code variant use one fixed profile, plus REX when
                        // present.
                        case ISReaderMode.CardRawOnly:
                            authProfile = hasRex ? new string[] {
                                AxisConstants.CARD_RAW_ONLY.token
                                ,AxisConstants.REX.token
                            } : new string[] {
                                AxisConstants.CARD_RAW_ONLY.token
                            };
                            break;
                        case ISReaderMode.CardRawAndPIN:
                            authProfile = hasRex ? new string[] {
                                AxisConstants.CARD_RAW_AND_PIN.token
                                ,AxisConstants.REX.token
                            } : new string[] {
                                    AxisConstants.CARD_RAW_AND_PIN.token
                            };
                            break;
                        case ISReaderMode.CardAndPIN:
                            // With facility code CARD_AND_PIN2 is paired with CARD_RAW_AND_PIN;
                            // without it CARD_AND_PIN is.
                            if (UseFacilityCode)
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_AND_PIN2.token
                                    ,AxisConstants.CARD_RAW_AND_PIN.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_AND_PIN2.token
                                    ,AxisConstants.CARD_RAW_AND_PIN.token
                                };
                            }
                            else
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_AND_PIN.token
                                    ,AxisConstants.CARD_RAW_AND_PIN.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_AND_PIN.token
                                    ,AxisConstants.CARD_RAW_AND_PIN.token
                                };
                            }
                            break;
                        case ISReaderMode.PINOnly:
                            authProfile = hasRex ? new string[] {
                                AxisConstants.PIN_ONLY.token
                                ,AxisConstants.REX.token
                            } : new string[] {
                                AxisConstants.PIN_ONLY.token
                            };
                            break;
                        // CardAndPINorPINOnly is built from the raw-card-only and PIN-only
                        // profiles, not from a combined card-and-PIN profile.
                        case ISReaderMode.CardAndPINorPINOnly:
                            authProfile = hasRex ? new string[] {
                                AxisConstants.CARD_RAW_ONLY.token
                                ,AxisConstants.PIN_ONLY.token
                                ,AxisConstants.REX.token
                            } : new string[] {
                                AxisConstants.CARD_RAW_ONLY.token
                                ,AxisConstants.PIN_ONLY.token
                            };
                            break;
                        case ISReaderMode.CardAndPINorCard:
                            // The REX and non-REX lists hold the same profiles apart from REX but
                            // in a different order, and the array is passed as is to
                            // SetAccessPoint.
                            if (UseFacilityCode)
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.PIN_ONLY.token
                                    ,AxisConstants.CARD_ONLY2.token
                                    ,AxisConstants.CARD_RAW_ONLY.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_RAW_ONLY.token
                                    ,AxisConstants.PIN_ONLY.token
                                    ,AxisConstants.CARD_ONLY2.token
                                };
                            }
                            else
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.PIN_ONLY.token
                                    ,AxisConstants.CARD_ONLY.token
                                    ,AxisConstants.CARD_RAW_ONLY.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_RAW_ONLY.token
                                    ,AxisConstants.PIN_ONLY.token
                                    ,AxisConstants.CARD_ONLY.token
                                };
                            }
                            break;
                        // The VIP modes pair a card VIP profile with a raw-card VIP profile.
                        case ISReaderMode.CardOnlyVIP:
                            if (UseFacilityCode)
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_ONLY_VIP2.token
                                    ,AxisConstants.CARD_RAW_AND_VIP.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_ONLY_VIP2.token
                                    ,AxisConstants.CARD_RAW_AND_VIP.token
                                };
                            }
                            else
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_ONLY_VIP.token
                                    ,AxisConstants.CARD_RAW_AND_VIP.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_ONLY_VIP.token
                                    ,AxisConstants.CARD_RAW_AND_VIP.token
                                };
                            }
                            break;
                        case ISReaderMode.CardAndPINorCardorVIP:
                            if (UseFacilityCode)
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_AND_PIN2_AND_VIP.token
                                    ,AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_AND_PIN2_AND_VIP.token
                                    ,AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token
                                };
                            }
                            else
                            {
                                authProfile = hasRex ? new string[] {
                                    AxisConstants.CARD_AND_PIN_AND_VIP.token
                                    ,AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token
                                    ,AxisConstants.REX.token
                                } : new string[] {
                                    AxisConstants.CARD_AND_PIN_AND_VIP.token
                                    ,AxisConstants.CARD_RAW_AND_PIN_AND_VIP.token
                                };
                            }
                            break;
                        // FacilityCode ignores UseFacilityCode and always uses FACILITY_CODE, plus
                        // REX when present.
                        case ISReaderMode.FacilityCode:
                            authProfile = hasRex ? new string[] {
                                AxisConstants.FACILITY_CODE.token
                                ,AxisConstants.REX.token
                            } : new string[] {
                                AxisConstants.FACILITY_CODE.token
                            };
                            break;
                        // Not reached by any mode that passes the first switch.
                        default:
                            break;
                    }

                    // The whole profile list is replaced, not merged, and the one updated access
                    // point is sent back in a one-element array.
                    ap.AuthenticationProfile = authProfile;
                    _pacsAxisService.SetAccessPoint(new[] { ap });
                }
            }
            catch (Exception ex)
            {
                // Failures from the token lookups, door commands or SetAccessPoint are logged with
                // the controller address and not rethrown, so the caller gets no signal. The door
                // may already be locked when a later step throws.
                Logger.Instance.LogException(ISLoggingLevel.Simple, "Controller " + Address, "ChangeReaderMode()", ex);
            }
        }
    }
}
