/*
 * Checks whether the door controller's access profiles and time schedules match what the host data
 * says they should be, and rebuilds or clears the controller's trigger and macro action rules.
 * Both check methods follow the same path. They page through the controller's list with a
 * continuation token, build the intended objects from the input, and return false at the first
 * mismatch. AddTriggerAndMacro first deletes every action rule. For each macro it then gets
 * configuration IDs from EnsureActionConfiguration and adds rules whose start events depend on the
 * firmware version. It reports the outcome through EventAvailable. ClearTriggerAndMacro removes
 * all rules, then all configurations, then turns off the virtual relays.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.Text;
using System.Threading;
using AxisInterface.AxisDoorControlService;
using AxisInterface.PACSAxisService;
using AxisInterface.ScheduleService;
using AxisInterface.TriggerAndMacroActionService;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System.Web.UI.WebControls;
using System.Net;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using System.Web;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {

        /// <summary>
        /// Returns true only when the controller holds exactly the intended set of profile tokens
        /// and each shared token has the same schedule tokens, compared as sets. Names,
        /// descriptions, Enabled flags and access policies are built but never compared.
        /// </summary>
        internal bool CheckSyncStateAccessLevels(List<AxisAccessLevel> accessLevels)
        {

            List<AccessPolicy> accessPolicies;
            // Always starts with the fixed always-access profile, so even an empty accessLevels
            // list expects exactly one profile on the controller.
            List < AccessProfile > intendedAccessProfileList = new List<AccessProfile>();
            List<AccessProfile> currentAccessProfileList = new List<AccessProfile>();
            List < string > policySchedule = new List<string>();
            List<ushort> controller1InclusivePointIDs = new List<ushort>();
            List<ushort> controller2InclusivePointIDs = new List<ushort>();
            AccessProfile[] responseAccessProfileList;
            // A null token asks the service for the first page. Each returned token requests the
            // next page until the service returns null or an empty string.
            string profileToken = null;

            do
            {
                profileToken = _pacsAxisService.GetAccessProfileList(null, profileToken, out responseAccessProfileList);

                // Empty or null pages are skipped. The loop keeps going as long as a continuation
                // token is returned.
                if (responseAccessProfileList != null && responseAccessProfileList.Count() > 0)
                {
                    currentAccessProfileList.AddRange(responseAccessProfileList);
                }
            } while (profileToken != null && profileToken != string.Empty);

            accessPolicies = new List<AccessPolicy>();
            // The fixed "Access_Level_Always" profile uses the "standard_always" schedule and
            // holds one policy for every access point whose entity type is named "Door".
            AccessProfile alwaysAccess = new AccessProfile();
            alwaysAccess.Enabled = true;
            alwaysAccess.token = "Access_Level_Always";
            alwaysAccess.Name = "Always Access Level";
            alwaysAccess.Description = "Always Access Level";
            alwaysAccess.Schedule = new string[] { "standard_always" };

            foreach (AccessPoint accessPoint in _accessPoints)
            {
                if (accessPoint.EntityType.Name == "Door")
                {
                    accessPolicies.Add(new AccessPolicy()
                    {
                        Schedule = new string[] { "standard_always" },
                        AccessPoint = accessPoint.token
                    });
                }
            }

            alwaysAccess.AccessPolicy = accessPolicies.ToArray();
            intendedAccessProfileList.Add(alwaysAccess);

            // Each access level yields up to two profiles, one for the door at port index 0 and
            // one for the door at port index 1.
            foreach (AxisAccessLevel currentAccessLevel in accessLevels)
            {
                // These lists are reused across access levels and would otherwise carry schedule
                // IDs from the previous level.
                controller1InclusivePointIDs.Clear();
                controller2InclusivePointIDs.Clear();
                Dictionary<ushort, List<ushort>> doorsAndSchedules = currentAccessLevel.TimeAndDoors;

                foreach (ushort TimeScheduleID in doorsAndSchedules.Keys)
                {
                    foreach (ushort DoorID in doorsAndSchedules[TimeScheduleID])
                    {
                        // Maps the host door ID to a door token and back to a port index. Only 0
                        // and 1 are used; any other index is silently dropped. A schedule ID
                        // reached through several doors on the same port is added more than once,
                        // but the set comparison below ignores those duplicates.
                        string doorToken = PointIDToToken(DoorID, TokenType.Door, TokenType.Door);
                        int portID = TokenToID(doorToken, TokenType.DoorToken);
                        if (portID == 0)
                        {
                            controller1InclusivePointIDs.Add(TimeScheduleID);
                        }
                        else if (portID == 1)
                        {
                            controller2InclusivePointIDs.Add(TimeScheduleID);
                        }
                    }
                }

                // Example: access level 5 with schedule 3 on a port-0 door gives token
                // "Access_Level_5_Door1" with schedules "time_schedule_3",
                // "holiday_time_schedule_3" and "holiday_additive_time_schedule_3".
                if (controller1InclusivePointIDs.Count != 0)
                {
                    policySchedule.Clear();
                    foreach (ushort TimeScheduleID in controller1InclusivePointIDs)
                    {
                        policySchedule.Add("time_schedule_" + TimeScheduleID.ToString());
                        policySchedule.Add("holiday_time_schedule_" + TimeScheduleID.ToString());
                        policySchedule.Add("holiday_additive_time_schedule_" + TimeScheduleID.ToString());
                    }


                    accessPolicies = new List<AccessPolicy>();

                    AccessProfile tempAccessProfile = new AccessProfile();
                    tempAccessProfile.Enabled = true;
                    tempAccessProfile.token = "Access_Level_" + currentAccessLevel.AccessLevelID.ToString() + "_Door1";
                    // An empty level name is replaced by a generated one such as "Access Level 5
                    // Door 1". Both name and description are cut to 63 characters.
                    tempAccessProfile.Name = (currentAccessLevel.Name == string.Empty ? "Access Level " + currentAccessLevel.AccessLevelID.ToString() + " Door 1" : currentAccessLevel.Name).TruncateToLength(63);
                    tempAccessProfile.Description = currentAccessLevel.Description.TruncateToLength(63);
                    doorsAndSchedules = currentAccessLevel.TimeAndDoors;
                    tempAccessProfile.Schedule = policySchedule.ToArray();

                    // Each policy uses "standard_always", while the level's time restriction sits
                    // in the profile-level Schedule. Only access points whose Entity equals the
                    // token of door index 0 are included.
                    string controller1DoorPointToken = PointIDToToken(0, TokenType.Door, TokenType.Door);
                    foreach (AccessPoint accessPoint in _accessPoints)
                    {
                        if (accessPoint.Entity == controller1DoorPointToken)
                        {
                            accessPolicies.Add(new AccessPolicy()
                            {
                                Schedule = new string[] { "standard_always" },
                                AccessPoint = accessPoint.token
                            });
                        }
                    }

                    tempAccessProfile.AccessPolicy = accessPolicies.ToArray();

                    intendedAccessProfileList.Add(tempAccessProfile);

                }

                // The second-door profile is only expected on a two-door controller. On a
                // single-door unit, port-1 schedule IDs collected above are ignored.
                if (controller2InclusivePointIDs.Count != 0 && _doors.Length == 2)
                {
                    policySchedule.Clear();
                    foreach (ushort TimeScheduleID in controller2InclusivePointIDs)
                    {
                        policySchedule.Add("time_schedule_" + TimeScheduleID.ToString());
                        policySchedule.Add("holiday_time_schedule_" + TimeScheduleID.ToString());
                        policySchedule.Add("holiday_additive_time_schedule_" + TimeScheduleID.ToString());
                    }


                    accessPolicies = new List<AccessPolicy>();

                    AccessProfile tempAccessProfile = new AccessProfile();
                    tempAccessProfile.Enabled = true;
                    tempAccessProfile.token = "Access_Level_" + currentAccessLevel.AccessLevelID.ToString() + "_Door2";
                    tempAccessProfile.Name = (currentAccessLevel.Name == string.Empty ? "Access Level " + currentAccessLevel.AccessLevelID.ToString() + " Door 2" : currentAccessLevel.Name).TruncateToLength(63);
                    tempAccessProfile.Description = currentAccessLevel.Description.TruncateToLength(63);
                    doorsAndSchedules = currentAccessLevel.TimeAndDoors;
                    tempAccessProfile.Schedule = policySchedule.ToArray();

                    string controller2DoorPointToken = PointIDToToken(1, TokenType.Door, TokenType.Door);
                    foreach (AccessPoint accessPoint in _accessPoints)
                    {
                        if (accessPoint.Entity == controller2DoorPointToken)
                        {
                            accessPolicies.Add(new AccessPolicy()
                            {
                                Schedule = new string[] { "standard_always" },
                                AccessPoint = accessPoint.token
                            });
                        }
                    }

                    tempAccessProfile.AccessPolicy = accessPolicies.ToArray();

                    intendedAccessProfileList.Add(tempAccessProfile);

                }
            }

            // Every intended profile must already exist by token. A missing profile, or one whose
            // schedule set differs, ends the check with false.
            foreach (AccessProfile intendedAccessProfile in intendedAccessProfileList)
            {
                AccessProfile existingAccessProfile = currentAccessProfileList.FirstOrDefault(a => { return a.token == intendedAccessProfile.token; });
                if (existingAccessProfile != null)
                {
                    // Except in both directions gives set equality, so schedule order and repeated
                    // entries do not matter. Example: {"a","b","b"} equals {"b","a"}.
                    if (existingAccessProfile.Schedule.Except(intendedAccessProfile.Schedule).Count() == 0 &&
                        intendedAccessProfile.Schedule.Except(existingAccessProfile.Schedule).Count() == 0)
                    {
                        continue;
                    }
                    return false;
                }
                return false;
            }

            // Any profile on the controller whose token is not intended, such as one left over
            // from a deleted access level, also makes the state out of sync.
            if (currentAccessProfileList.Select(eap => eap.token).Except(intendedAccessProfileList.Select(p => p.token)).Count() > 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true when every intended "time_schedule_" entry exists with an identical
        /// definition string. Unlike the access-profile check, extra schedules on the controller
        /// are not looked for. Holiday schedules are not built or checked here.
        /// </summary>
        internal bool CheckSyncStateTimeschedules(List<ISTimeSchedule> timeSchedules)
        {
            // One builder is reused for every schedule and cleared after each definition is read
            // out.
            StringBuilder result = new StringBuilder();

            List<Schedule> intendedScheduleList = new List<Schedule>();
            List<Schedule> currentScheduleList = new List<Schedule>();

            Schedule tempSchedule;

            Schedule[] responseSchedules;
            string tokenToGetFromAcs = null;

            do
            {
                // Same paging pattern as the profile check. Non-null pages are appended even when
                // they hold no items.
                tokenToGetFromAcs = _scheduleService.GetScheduleList(null, tokenToGetFromAcs, out responseSchedules);
                if (responseSchedules != null)
                {
                    currentScheduleList.AddRange(responseSchedules);
                }
            } while (tokenToGetFromAcs != null && tokenToGetFromAcs != string.Empty);

            foreach (ISTimeSchedule tempTimeSchedule in timeSchedules)
            {
                // Name, description and exception definition are filled in, but only token and
                // ScheduleDefinition take part in the comparison.
                tempSchedule = new Schedule();
                tempSchedule.Name = tempTimeSchedule.Name.TruncateToLength(63);
                tempSchedule.Description = tempTimeSchedule.Description.TruncateToLength(63);
                tempSchedule.ExceptionScheduleDefinition = string.Empty;
                tempSchedule.token = "time_schedule_" + tempTimeSchedule.ScheduleID.ToString();

                // The definition is iCalendar text with "\n" line endings. Because the comparison
                // is an exact string match, any difference in line endings, property order or
                // spacing from what the controller returns makes the check fail.
                result.Append("BEGIN:VCALENDAR\n");
                result.Append("PRODID:\n");
                result.Append("VERSION:2.0\n");
                // All twelve intervals are always passed, each with its 1-based index. What
                // BuildICalendar emits for an unused interval decides what the expected text
                // contains.
                result.Append(BuildICalendar(tempTimeSchedule.Interval1, 1));
                result.Append(BuildICalendar(tempTimeSchedule.Interval2, 2));
                result.Append(BuildICalendar(tempTimeSchedule.Interval3, 3));
                result.Append(BuildICalendar(tempTimeSchedule.Interval4, 4));
                result.Append(BuildICalendar(tempTimeSchedule.Interval5, 5));
                result.Append(BuildICalendar(tempTimeSchedule.Interval6, 6));
                result.Append(BuildICalendar(tempTimeSchedule.Interval7, 7));
                result.Append(BuildICalendar(tempTimeSchedule.Interval8, 8));
                result.Append(BuildICalendar(tempTimeSchedule.Interval9, 9));
                result.Append(BuildICalendar(tempTimeSchedule.Interval10, 10));
                result.Append(BuildICalendar(tempTimeSchedule.Interval11, 11));
                result.Append(BuildICalendar(tempTimeSchedule.Interval12, 12));
                result.Append("END:VCALENDAR\n");

                tempSchedule.ScheduleDefinition = result.ToString();

                intendedScheduleList.Add(tempSchedule);
                result.Clear();
            }

            foreach (Schedule intendedSchedule in intendedScheduleList)
            {
                Schedule existingSchedule = currentScheduleList.FirstOrDefault(a => { return a.token == intendedSchedule.token; });
                if (existingSchedule != null)
                {
                    // String.Equals here is an ordinal, case-sensitive comparison.
                    if (existingSchedule.ScheduleDefinition.Equals(intendedSchedule.ScheduleDefinition))
                    {
                        continue;
                    }
                    return false;
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// Replaces the controller's action rules with rules built from the macro list and always
        /// raises one log event. The event carries SE072 on success or SE073 if any step throws. An
        /// exception stops processing, so rules already added stay in place.
        /// </summary>
        internal void AddTriggerAndMacro(List<AxisTriggerAndMacro> macros)
        {
            // The message is prepared before the try so that both the success and failure paths
            // can report through the same object.
            ISMessage returnMsg = new ISMessage();
            returnMsg.ControllerID = _controllerID;
            returnMsg.CommandType = ISCommandType.Log;
            returnMsg.IPAddress = base.Address;
            returnMsg.PointType = ISPoint.Controller;

            try
            {
                Dictionary<string, string> actionConfigurationIDDictionary = new Dictionary<string, string>();
                NewActionRule tempActionRule;
                FilterType tempFilterType;

                string stateChangeEventConfig;
                string stateChangeRestoreEventConfig;

                // Every existing rule is removed first. Action configurations are not removed here
                // and are reused through EnsureActionConfiguration.
                ActionRule[] currentActionRules = _triggerAndMacroActionService.GetActionRules();
                if (currentActionRules != null)
                {
                    foreach (ActionRule rule in currentActionRules)
                    {
                        _triggerAndMacroActionService.RemoveActionRule(rule.RuleID);
                    }
                }

                foreach (AxisTriggerAndMacro tempTrigerAndMacro in macros)
                {
                    // Rules are re-read for each macro, so the name checks below see rules added
                    // for earlier macros in the same list.
                    currentActionRules = _triggerAndMacroActionService.GetActionRules();

                    // A fresh parameter dictionary is made per macro. Only the reader-mode case
                    // adds to it.
                    Dictionary<string, string> parameters = new Dictionary<string, string>();
                    tempActionRule = new NewActionRule();
                    stateChangeEventConfig = string.Empty;
                    stateChangeRestoreEventConfig = string.Empty;

                    // Output-state mapping applies only to non-input triggers on ports 1 and 2.
                    // Example: IOPort 2 with OutputStateHigh false gives event "IO2Low" and
                    // restore "IO2High". Any other port, or an input trigger, leaves both strings
                    // empty.
                    if (tempTrigerAndMacro.IOPort == 1 && tempTrigerAndMacro.OutputStateHigh && !tempTrigerAndMacro.IsInputTrigger)
                    {
                        stateChangeEventConfig = "IO1High";
                        stateChangeRestoreEventConfig = "IO1Low";
                    }
                    else if (tempTrigerAndMacro.IOPort == 1 && !tempTrigerAndMacro.OutputStateHigh && !tempTrigerAndMacro.IsInputTrigger)
                    {
                        stateChangeEventConfig = "IO1Low";
                        stateChangeRestoreEventConfig = "IO1High";
                    }
                    else if (tempTrigerAndMacro.IOPort == 2 && tempTrigerAndMacro.OutputStateHigh && !tempTrigerAndMacro.IsInputTrigger)
                    {
                        stateChangeEventConfig = "IO2High";
                        stateChangeRestoreEventConfig = "IO2Low";
                    }
                    else if (tempTrigerAndMacro.IOPort == 2 && !tempTrigerAndMacro.OutputStateHigh && !tempTrigerAndMacro.IsInputTrigger)
                    {
                        stateChangeEventConfig = "IO2Low";
                        stateChangeRestoreEventConfig = "IO2High";
                    }

                    if (stateChangeEventConfig != string.Empty)
                    {
                        // The out dictionary is replaced on every EnsureActionConfiguration call,
                        // so each lookup below reads from the dictionary returned by the most
                        // recent call in this iteration.
                        EnsureActionConfiguration(stateChangeEventConfig, parameters, out actionConfigurationIDDictionary);
                    }

                    if (stateChangeRestoreEventConfig != string.Empty)
                    {
                        EnsureActionConfiguration(stateChangeRestoreEventConfig, parameters, out actionConfigurationIDDictionary);
                    }

                    // Macro types without a case here get only the output configurations ensured
                    // above and no rules.
                    switch (tempTrigerAndMacro.Macro)
                    {
                        case MacroType.Mantrap:
                            EnsureActionConfiguration("Mantrap", parameters, out actionConfigurationIDDictionary);

                            // The whole mantrap block is skipped when a rule with this name
                            // already exists.
                            if (!currentActionRules.Any(z => z.Name == tempTrigerAndMacro.EventCodeTrigger + " " + tempTrigerAndMacro.Door.ToString() + " Trigger"))
                            {
                                // Mantrap builds four rules, changing Door and EventCodeTrigger on
                                // the macro object itself. For door 0 and then door 1, an "IO012"
                                // event fires the Lock configuration of the other door and an
                                // "IO011" event fires its Unlock configuration.
                                tempTrigerAndMacro.Door = 0;
                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Mantrap Door" + tempTrigerAndMacro.Door.ToString() + " Open Trigger";
                                tempTrigerAndMacro.EventCodeTrigger = "IO012";
                                // Firmware 1.50 or newer uses GenerateTopic and older firmware
                                // uses GenerateTopicLegacy. Example: 1.49 takes the legacy path,
                                // while 1.50 and 2.0 take the new one. The same test repeats
                                // before every rule below.
                                if(MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["Mantrap Lock Door 2"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Mantrap Door" + tempTrigerAndMacro.Door.ToString() + " Close Trigger";
                                tempTrigerAndMacro.EventCodeTrigger = "IO011";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["Mantrap Unlock Door 2"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                // Second half of the mantrap: door 1's open and close events drive
                                // the "Door 1" lock and unlock configurations.
                                tempTrigerAndMacro.Door = 1;
                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Mantrap Door" + tempTrigerAndMacro.Door.ToString() + " Open Trigger";
                                tempTrigerAndMacro.EventCodeTrigger = "IO012";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["Mantrap Lock Door 1"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Mantrap Door" + tempTrigerAndMacro.Door.ToString() + " Close Trigger";
                                tempTrigerAndMacro.EventCodeTrigger = "IO011";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["Mantrap Unlock Door 1"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);
                            }
                            break;
                        case MacroType.LinkFormC:
                        case MacroType.KeypadBeepandLED:
                        case MacroType.EventTriggersOutput:
                            // Adds two rules with the same start event. One fires the physical
                            // output configuration and the other fires the "Virtual"-prefixed
                            // configuration of the same name.
                            if (!currentActionRules.Any(z => z.Name == tempTrigerAndMacro.EventCodeTrigger + " " + tempTrigerAndMacro.Door.ToString() + " Trigger"))
                            {

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = tempTrigerAndMacro.EventCodeTrigger + " Door" + tempTrigerAndMacro.Door.ToString() + " Trigger";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary[stateChangeEventConfig];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = tempTrigerAndMacro.EventCodeTrigger + " Door" + tempTrigerAndMacro.Door.ToString() + " Trigger Virtual IO";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, true, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["Virtual" + stateChangeEventConfig];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);
                            }

                            // Reset rules are added only when a restore event code is given. The
                            // false flag makes the topic use the restore event. The reset rules
                            // fire the restore-state configurations, such as "IO1Low" after an
                            // "IO1High" trigger.
                            if (tempTrigerAndMacro.EventCodeRestore != null && tempTrigerAndMacro.EventCodeRestore != string.Empty && !currentActionRules.Any(z => z.Name == tempTrigerAndMacro.EventCodeTrigger + " " + tempTrigerAndMacro.Door.ToString() + " Reset"))
                            {
                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = tempTrigerAndMacro.EventCodeTrigger + " Door" + tempTrigerAndMacro.Door.ToString() + " Reset";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, false, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, false, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary[stateChangeRestoreEventConfig];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = tempTrigerAndMacro.EventCodeTrigger + " Door" + tempTrigerAndMacro.Door.ToString() + " Reset Virtual IO";
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    GenerateTopic(tempTrigerAndMacro, false, out tempFilterType);
                                }
                                else
                                {
                                    GenerateTopicLegacy(tempTrigerAndMacro, false, out tempFilterType);
                                }
                                tempActionRule.StartEvent = tempFilterType;
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["Virtual" + stateChangeRestoreEventConfig];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);
                            }
                            break;
                        case MacroType.InputTriggersReadermode:
                            // The reader mode travels as a parameter of the configuration.
                            // Example: door 1 with InputStateHigh true ensures "ReaderModeOnInput
                            // D1 Active", and the same key is used for the lookup below.
                            parameters.Add("ReaderMode", tempTrigerAndMacro.ReaderMode.ToString());
                            EnsureActionConfiguration($"ReaderModeOnInput D{tempTrigerAndMacro.Door} {(tempTrigerAndMacro.InputStateHigh ? "Active" : "Inactive")}", parameters, out actionConfigurationIDDictionary);

                            if (!currentActionRules.Any(z => z.Name == $"ReaderModeIO{tempTrigerAndMacro.IOPort.ToString()}Active"))
                            {
                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = $"ReaderModeIO IO{tempTrigerAndMacro.IOPort} {(tempTrigerAndMacro.InputStateHigh ? "Active" : "Inactive")}";
                                // The start event filters the I/O port topic on port number and
                                // state. Example: IOPort 2 with InputStateHigh true matches port
                                // "2" and state "1".
                                tempActionRule.StartEvent = FormatTopicExpression("tns1:Device/tnsaxis:IO/Port", "boolean(//SimpleItem[@Name=\"port\" and @Value=\"" + tempTrigerAndMacro.IOPort.ToString() + "\"]) and boolean(//SimpleItem[@Name=\"state\" and @Value=\"" + (tempTrigerAndMacro.InputStateHigh ? 1 : 0).ToString() + "\"])");
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary[$"ReaderModeOnInput D{tempTrigerAndMacro.Door} {(tempTrigerAndMacro.InputStateHigh ? "Active" : "Inactive")}"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);
                            }
                            break;
                        case MacroType.FirstManInUnlock:

                            // Four rules keyed on virtual input port Door+20 (door 1 uses port
                            // 21). A grant at the unlock reader fires only while that input is
                            // inactive, and a grant at the lock reader only while it is active.
                            // The door unlock and lock rules fire when the input becomes active or
                            // inactive.
                            EnsureActionConfiguration("FirstPersonIn" + tempTrigerAndMacro.Door.ToString(), parameters, out actionConfigurationIDDictionary);

                            if (!currentActionRules.Any(z => z.Name == "Door" + tempTrigerAndMacro.Door.ToString() + "FirstPersonInUnlock"))
                            {
                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Door" + tempTrigerAndMacro.Door.ToString() + "FirstPersonInUnlock Virtual";

                                // Parameters must hold "UnlockReader" as text that parses to
                                // ushort. A missing key or a bad number throws and is reported as
                                // SE073.
                                string unlockReader = tempTrigerAndMacro.Parameters["UnlockReader"];

                                // The firmware version picks which token mapping builds the
                                // reader's access point token inside the filter.
                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    tempActionRule.StartEvent =
                                        FormatTopicExpression("tns1:AccessControl/AccessGranted/Credential",
                                            "boolean(//SimpleItem[@Name=\"AccessPointToken\" and @Value=\"" + PointIDToToken(ushort.Parse(unlockReader), TokenType.Reader, TokenType.AccessPointToken) + "\"])");
                                }
                                else
                                {
                                    tempActionRule.StartEvent =
                                       FormatTopicExpression("tns1:AccessControl/AccessGranted/Credential",
                                           "boolean(//SimpleItem[@Name=\"AccessPointToken\" and @Value=\"" + PointIDToTokenLegacy(ushort.Parse(unlockReader), TokenType.Reader, TokenType.AccessPointToken) + "\"])");
                                }

                                // The condition requires the virtual input to be inactive, so the
                                // unlock reader only has an effect while the door is not already
                                // in first-person-in mode.
                                tempActionRule.Conditions = new FilterType[1]
                                {
                                        FormatTopicExpression("tns1:Device/tnsaxis:IO/VirtualInput", "boolean(//SimpleItem[@Name=\"port\" and @Value=\"" + (tempTrigerAndMacro.Door + 20).ToString() + "\"]) and boolean(//SimpleItem[@Name=\"active\" and @Value=\"0\"])")
                                };
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["FirstPersonIn Unlock Door " + tempTrigerAndMacro.Door.ToString() + " VirtualIO"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Door" + tempTrigerAndMacro.Door.ToString() + "FirstPersonInUnlock";
                                // This rule reacts to the virtual input becoming active and fires
                                // the actual door-unlock configuration.
                                tempActionRule.StartEvent = FormatTopicExpression("tns1:Device/tnsaxis:IO/VirtualInput", "boolean(//SimpleItem[@Name=\"port\" and @Value=\"" + (tempTrigerAndMacro.Door + 20).ToString() + "\"]) and boolean(//SimpleItem[@Name=\"active\" and @Value=\"1\"])");
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["FirstPersonIn Unlock Door " + tempTrigerAndMacro.Door.ToString()];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);
                            }

                            // Mirror of the unlock pair, checked separately so that an existing
                            // unlock rule does not stop the lock rules from being added.
                            if (!currentActionRules.Any(z => z.Name == "Door" + tempTrigerAndMacro.Door.ToString() + "FirstPersonInLock"))
                            {
                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Door" + tempTrigerAndMacro.Door.ToString() + "FirstPersonInLock Virtual";

                                // Same requirement as UnlockReader: the key must exist and parse
                                // to ushort, or the whole call ends with SE073.
                                string lockReader = tempTrigerAndMacro.Parameters["LockReader"];

                                if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                                {
                                    tempActionRule.StartEvent =
                                        FormatTopicExpression("tns1:AccessControl/AccessGranted/Credential",
                                            "boolean(//SimpleItem[@Name=\"AccessPointToken\" and @Value=\"" + PointIDToToken(ushort.Parse(lockReader), TokenType.Reader, TokenType.AccessPointToken) + "\"])");
                                }
                                else
                                {
                                    tempActionRule.StartEvent =
                                       FormatTopicExpression("tns1:AccessControl/AccessGranted/Credential",
                                           "boolean(//SimpleItem[@Name=\"AccessPointToken\" and @Value=\"" + PointIDToTokenLegacy(ushort.Parse(lockReader), TokenType.Reader, TokenType.AccessPointToken) + "\"])");
                                }

                                // The lock reader only acts while the virtual input is active,
                                // which is the opposite of the unlock condition.
                                tempActionRule.Conditions = new FilterType[1]
                                {
                                        FormatTopicExpression("tns1:Device/tnsaxis:IO/VirtualInput", "boolean(//SimpleItem[@Name=\"port\" and @Value=\"" + (tempTrigerAndMacro.Door + 20).ToString() + "\"]) and boolean(//SimpleItem[@Name=\"active\" and @Value=\"1\"])")
                                };
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["FirstPersonIn Lock Door " + tempTrigerAndMacro.Door.ToString() + " VirtualIO"];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);

                                tempActionRule = new NewActionRule();
                                tempActionRule.Name = "Door" + tempTrigerAndMacro.Door.ToString() + "FirstPersonInLock";
                                // Fires the door-lock configuration when the virtual input returns
                                // to inactive.
                                tempActionRule.StartEvent = FormatTopicExpression("tns1:Device/tnsaxis:IO/VirtualInput", "boolean(//SimpleItem[@Name=\"port\" and @Value=\"" + (tempTrigerAndMacro.Door + 20).ToString() + "\"]) and boolean(//SimpleItem[@Name=\"active\" and @Value=\"0\"])");
                                tempActionRule.PrimaryAction = actionConfigurationIDDictionary["FirstPersonIn Lock Door " + tempTrigerAndMacro.Door.ToString()];
                                tempActionRule.Enabled = true;
                                _triggerAndMacroActionService.AddActionRule(tempActionRule);
                            }
                            break;
                    }
                }


                // The timestamp uses server local time when UseServerTime is set, otherwise the
                // controller's POSIX time zone with DST handling. The result is
                // "SE072|date|controllerID|CONTROLLER||0".
                var date = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
                returnMsg.results.Add(Guid.NewGuid().ToString(), "SE072|" + date + "|" + _controllerID.ToString() + "|CONTROLLER||0");
            }
            catch (Exception e)
            {
                // Same format as the success entry but with code SE073. The exception is logged
                // only at INFO level and is not rethrown.
                var date = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);
                returnMsg.results.Add(Guid.NewGuid().ToString(), "SE073|" + date + "|" + _controllerID.ToString() + "|CONTROLLER||0");
                Logger.Instance.LogException(ISLoggingLevel.INFO, e);
            }
            // Raised after both success and failure, so listeners always get exactly one result
            // per call.
            EventAvailable(this, new ISMessageArgs() { message = returnMsg });
        }

        /// <summary>
        /// Removes every action rule, then every action configuration, then turns off all virtual
        /// relays. Exceptions are only logged: no event is raised and the remaining steps are
        /// skipped.
        /// </summary>
        internal void ClearTriggerAndMacro()
        {
            try
            {
                // Rules are removed before configurations, so no remaining rule's PrimaryAction
                // refers to a configuration that has already been deleted.
                ActionRule[] currentActionRules = _triggerAndMacroActionService.GetActionRules();
                if (currentActionRules != null)
                {
                    foreach (ActionRule rule in currentActionRules)
                    {
                        _triggerAndMacroActionService.RemoveActionRule(rule.RuleID);
                    }
                }

                ActionConfiguration[] configs = _triggerAndMacroActionService.GetActionConfigurations();
                if (configs != null)
                {
                    foreach (ActionConfiguration configuration in configs)
                    {
                        _triggerAndMacroActionService.RemoveActionConfiguration(configuration.ConfigurationID);
                    }
                }

                // Relays are numbered from 1 up to and including A1001_VIRTUAL_IO, and each one is
                // set to false.
                for (ushort i = 1; i <= A1001_VIRTUAL_IO; i++)
                {
                    SetVirtualRelay(i, false);
                }

            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.INFO, e);
            }

        }
    }
}
