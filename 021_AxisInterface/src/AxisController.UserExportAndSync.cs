/*
 * Works against the Axis door, user and credential web services in two parallel forms: one uses
 * the current service clients and one the legacy clients, and each pair of methods runs the same
 * steps on its own generated types. The door-schedule pair finds the schedule configuration whose
 * token matches a point's door token, deletes it, and writes back a single always-lock schedule
 * under that same token. The export pair reads every credential first, then pages through users
 * and writes one tab-delimited line per user holding that user's credential fields.
 * CheckSyncStateUsers loads users, credentials and access profiles, then compares the profiles
 * each local user should have with those Axis holds on each of its credentials. The schedule and
 * export methods log failures and swallow them, while the sync check lets service exceptions reach
 * its caller.
 */
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Text;
using AxisInterface.AxisDoorControlService;
using AxisInterface.DoorControlServiceLegacy;
using AxisInterface.PACSServiceLegacy;
using AxisInterface.UserService;
using AxisInterface.UserServiceLegacy;
using AxisInterface.PACSAxisService;
using System.IO;


namespace AxisInterface
{
    /// <summary>
    /// This class controls the communication with the Axis PACS system.  This class is in charge of polling the Axis PACS system
    /// and synchronizing access levels between the Raldarel system and the Axis system.
    /// </summary>
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// At times it is necessary to remove the door control utilizing doorschedules on a door.  This function will remove
        /// all door schedules from a door in the axis system.
        /// </summary>
        /// <param name="pointID">This should be the point id of the ControlPoint being operated.</param>
        private void RemoveDoorSchedule(ushort pointID)
        {
            AxisInterface.AxisDoorControlService.DoorScheduleConfiguration[] doors;
            List<string> doorTokenList = new List<string>();
            List<string> scheduleTokenList = new List<string>();

            string doorToken = string.Empty;

            try
            {
                // The point ID doubles as an index bound: only IDs below the number of cached
                // doors are handled. An out-of-range ID returns silently without any service call
                // or log entry.
                if (_doors.Length > pointID)
                {
                    // The door token from the point ID is the key both for finding the existing
                    // configuration and for the replacement written below.
                    doorToken = PointIDToToken(pointID, TokenType.Door, TokenType.Door);

                    // Both filter arguments are null, so the whole configuration list is requested
                    // and then filtered here by token.
                    _axisDoorService.GetDoorScheduleConfigurationList(null, null, out doors);

                    foreach (AxisInterface.AxisDoorControlService.DoorScheduleConfiguration doorSchedule in doors)
                    {
                        if (doorToken == doorSchedule.token)
                        {
                            doorTokenList.Add(doorToken);
                        }
                    }
                    // Nothing is removed or written when no configuration carries this door's
                    // token. Such a door keeps having none instead of receiving the lock schedule.
                    if (doorTokenList.Count != 0)
                    {
                        // The old configuration is removed before the replacement is set. If the
                        // set call then throws, the catch below runs and the door is left with no
                        // configuration at all.
                        _axisDoorService.RemoveDoorScheduleConfiguration(doorTokenList.ToArray());

                        AxisInterface.AxisDoorControlService.DoorScheduleConfiguration doorConfig = new AxisInterface.AxisDoorControlService.DoorScheduleConfiguration();
                        AxisInterface.AxisDoorControlService.DoorSchedule doorSchedule = new AxisInterface.AxisDoorControlService.DoorSchedule();
                        List<AxisInterface.AxisDoorControlService.ScheduledState> scheduledStates = new List<AxisInterface.AxisDoorControlService.ScheduledState>();
                        AxisInterface.AxisDoorControlService.ScheduledState scheduledState = new AxisInterface.AxisDoorControlService.ScheduledState();
                        // The replacement has one scheduled state, tied to the "standard_always"
                        // schedule token with Lock as its enter action. The door therefore ends up
                        // with that lock schedule in place of whatever it had.
                        scheduledState.ScheduleToken = new string[] { "standard_always" };
                        scheduledState.EnterAction = AxisInterface.AxisDoorControlService.DoorActionType.Lock;
                        scheduledStates.Add(scheduledState);

                        doorSchedule.ScheduledState = scheduledStates.ToArray();

                        doorConfig.Name = "";
                        doorConfig.Description = "";
                        doorConfig.DoorSchedule = new AxisInterface.AxisDoorControlService.DoorSchedule[] { doorSchedule };
                        doorConfig.token = doorToken;

                        // The new configuration reuses doorToken, so it takes the key of the one
                        // just removed.
                        _axisDoorService.SetDoorScheduleConfiguration(new AxisInterface.AxisDoorControlService.DoorScheduleConfiguration[] { doorConfig });
                    }

                }
            }
            catch (Exception e)
            {
                // Exceptions from the lookup, the removal or the set are logged with the
                // controller ID and not rethrown, so the caller gets no sign of failure.
                IS2000Common.Logger.Instance.LogException(ISLoggingLevel.Exception, "Controller " + this._controllerID, "RemoveDoorSchedule()", e);
            }

        }

        /// <summary>
        /// At times it is necessary to remove the door control utilizing doorschedules on a door.  This function will remove
        /// all door schedules from a door in the axis system.
        /// </summary>
        /// <param name="pointID">This should be the point id of the ControlPoint being operated.</param>
        private void RemoveDoorScheduleLegacy(ushort pointID)
        {
            AxisInterface.AxisDoorControlServiceLegacy.DoorScheduleConfiguration[] doors;
            List<string> doorTokenList = new List<string>();
            List<string> scheduleTokenList = new List<string>();

            string doorToken = string.Empty;

            try
            {
                // Same bound check as the current-service version, but against the legacy door
                // cache, with the legacy token mapping below.
                if (_doorsLegacy.Length > pointID)
                {
                    doorToken = PointIDToTokenLegacy(pointID, TokenType.Door, TokenType.Door);

                    // The whole list is requested unfiltered and matched locally by token, as in
                    // the current-service version.
                    _axisDoorServiceLegacy.GetDoorScheduleConfigurationList(null, null, out doors);

                    foreach (AxisInterface.AxisDoorControlServiceLegacy.DoorScheduleConfiguration doorSchedule in doors)
                    {
                        if (doorToken == doorSchedule.token)
                        {
                            doorTokenList.Add(doorToken);
                        }
                    }
                    if (doorTokenList.Count != 0)
                    {
                        // Remove-then-set order matches the current-service version; a failure
                        // between the two calls leaves the door without a configuration.
                        _axisDoorServiceLegacy.RemoveDoorScheduleConfiguration(doorTokenList.ToArray());

                        AxisInterface.AxisDoorControlServiceLegacy.DoorScheduleConfiguration doorConfig = new AxisInterface.AxisDoorControlServiceLegacy.DoorScheduleConfiguration();
                        AxisInterface.AxisDoorControlServiceLegacy.DoorSchedule doorSchedule = new AxisInterface.AxisDoorControlServiceLegacy.DoorSchedule();
                        List<AxisInterface.AxisDoorControlServiceLegacy.ScheduledState> scheduledStates = new List<AxisInterface.AxisDoorControlServiceLegacy.ScheduledState>();
                        AxisInterface.AxisDoorControlServiceLegacy.ScheduledState scheduledState = new AxisInterface.AxisDoorControlServiceLegacy.ScheduledState();
                        scheduledState.ScheduleToken = new string[] { "standard_always" };
                        scheduledState.EnterAction = AxisInterface.AxisDoorControlServiceLegacy.DoorActionType.Lock;
                        scheduledStates.Add(scheduledState);

                        doorSchedule.ScheduledState = scheduledStates.ToArray();

                        doorConfig.Name = "";
                        doorConfig.Description = "";
                        doorConfig.DoorSchedule = new AxisInterface.AxisDoorControlServiceLegacy.DoorSchedule[] { doorSchedule };
                        doorConfig.token = doorToken;

                        // Writes the same single always-lock scheduled state under the removed
                        // configuration's token, using the legacy types.
                        _axisDoorServiceLegacy.SetDoorScheduleConfiguration(new AxisInterface.AxisDoorControlServiceLegacy.DoorScheduleConfiguration[] { doorConfig });
                    }

                }
            }
            catch (Exception e)
            {
                // Logged and swallowed like the current-service version, so callers cannot tell
                // the two apart when they fail.
                IS2000Common.Logger.Instance.LogException(ISLoggingLevel.Exception, "Controller " + this._controllerID, "RemoveDoorSchedule()", e);
            }
        }

        /// <summary>
        /// Exports the data from the axis system to tab delimited text.
        /// </summary>
        /// <param name="filename">The filename to write the user data to.</param>
        private void ExportUserData(string filename)
        {
            try
            {
                StringBuilder fileContents = new StringBuilder();
                StringBuilder lineOutput = new StringBuilder();
                string token = string.Empty;
                AxisInterface.UserService.Attribute attribute;
                AxisInterface.PACSAxisService.IdData id;
                string nextBatchToken = null;
                AxisInterface.UserService.User[] users;
                AxisInterface.PACSAxisService.Credential[] credentials;
                List<AxisInterface.PACSAxisService.Credential> credList = new List<AxisInterface.PACSAxisService.Credential>();

                // All credentials are read before any user, in batches of 200, so each user's
                // credentials can be matched from memory. The loop stops when the service returns
                // a null or empty continuation token.
                do
                {
                    nextBatchToken = _pacsAxisService.GetCredentialList(200, nextBatchToken, out credentials);
                    credList.AddRange(credentials);
                } while (nextBatchToken != string.Empty && nextBatchToken != null);

                // Reset so that user paging starts from the first batch and does not reuse the
                // credential continuation token.
                nextBatchToken = null;

                do
                {
                    nextBatchToken = _userService.GetUserList(200, nextBatchToken, out users);

                    if (users != null)
                    {
                        foreach (AxisInterface.UserService.User user in users)
                        {

                            lineOutput.Clear();
                            // First and last names are written only when the attribute exists. A
                            // user missing one has fewer leading columns, so every later field on
                            // that line shifts left by one.
                            attribute = user.Attribute.FirstOrDefault(ufn => ufn.Name == "FirstName");
                            if (attribute != null)
                            {
                                lineOutput.Append(attribute.Value + "\t");
                            }
                            attribute = user.Attribute.FirstOrDefault(ufn => ufn.Name == "LastName");
                            if (attribute != null)
                            {
                                lineOutput.Append(attribute.Value + "\t");
                            }
                            // Where never returns null, so this check always passes. A user with
                            // no credentials gets a line holding only the name fields.
                            var credForUser = credList.Where(a => a.UserToken == user.token);
                            if (credForUser != null)
                            {
                                foreach (var credData in credForUser)
                                {

                                    // Each credential adds eight tab-terminated fields: enabled
                                    // flag, valid-from, valid-to and five IdData values. A user
                                    // with two credentials therefore gets sixteen such fields on
                                    // one line.
                                    lineOutput.Append((credData.Enabled) ? "true\t" : "false\t");
                                    // A date whose Specified flag is false gives an empty field,
                                    // which keeps the column count fixed. A set date prints as
                                    // abbreviated month, day, four-digit year, then a 24-hour time
                                    // with milliseconds after a colon.
                                    lineOutput.Append((credData.ValidFromSpecified) ? (credData.ValidFrom.ToString("MMM dd, yyyy HH:mm:ss:fff") + "\t") : "\t");
                                    lineOutput.Append((credData.ValidToSpecified) ? (credData.ValidTo.ToString("MMM dd, yyyy HH:mm:ss:fff") + "\t") : "\t");

                                    //Card Number
                                    id = null;
                                    // IdData entries are found by name, and the first match wins.
                                    // A missing entry writes an empty field, so the column stays
                                    // in place.
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "CardNr");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //HID Number Data
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "Card");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //PIN
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "PIN");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //ID
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "Card");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //FacilityCode
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "FacilityCode");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");
                                }
                            }

                            // Each user's line ends with CR LF, independent of the platform's
                            // newline.
                            fileContents.Append(lineOutput.ToString() + "\r\n");

                        }

                    }

                    // The file is rewritten after each batch with everything gathered so far, so
                    // after the last batch it holds every user. A new StreamWriter replaces any
                    // existing content at that path.
                    using (StreamWriter OutputFile = new StreamWriter(filename))
                    {
                        OutputFile.Write(fileContents.ToString());
                    }

                } while (nextBatchToken != string.Empty && nextBatchToken != null);

            }
            catch (Exception e)
            {
                // Logged without the controller ID. A failure during credential reading leaves the
                // file untouched, while a later failure leaves whatever the last completed batch
                // wrote.
                IS2000Common.Logger.Instance.LogException(ISLoggingLevel.Exception, e);
            }

        }

        /// <summary>
        /// Exports the data from the axis system to tab delimited text.
        /// </summary>
        /// <param name="filename">The filename to write the user data to.</param>
        private void ExportUserDataLegacy(string filename)
        {
            try
            {
                StringBuilder fileContents = new StringBuilder();
                StringBuilder lineOutput = new StringBuilder();
                string token = string.Empty;
                AxisInterface.UserServiceLegacy.Attribute attribute;
                AxisInterface.PACSServiceLegacy.IdData id;
                string nextBatchToken = null;
                AxisInterface.UserServiceLegacy.User[] users;
                AxisInterface.PACSServiceLegacy.Credential[] credentials;
                List<AxisInterface.PACSServiceLegacy.Credential> credList = new List<AxisInterface.PACSServiceLegacy.Credential>();

                do
                {
                    // Credentials are read in full first, in batches of 200, exactly as in the
                    // current-service export, but from the legacy PACS client.
                    nextBatchToken = _pacsServiceLegacy.GetCredentialList(200, nextBatchToken, out credentials);
                    credList.AddRange(credentials);
                } while (nextBatchToken != string.Empty && nextBatchToken != null);

                // Reset so user paging begins at the first batch.
                nextBatchToken = null;

                do
                {
                    nextBatchToken = _userServiceLegacy.GetUserList(200, nextBatchToken, out users);

                    if (users != null)
                    {
                        foreach (var user in users)
                        {

                            lineOutput.Clear();
                            // Name columns are conditional here too, so missing attributes shift
                            // the columns that follow.
                            attribute = user.Attribute.FirstOrDefault(ufn => ufn.Name == "FirstName");
                            if (attribute != null)
                            {
                                lineOutput.Append(attribute.Value + "\t");
                            }
                            attribute = user.Attribute.FirstOrDefault(ufn => ufn.Name == "LastName");
                            if (attribute != null)
                            {
                                lineOutput.Append(attribute.Value + "\t");
                            }
                            var credForUser = credList.Where(a => a.UserToken == user.token);
                            if (credForUser != null)
                            {
                                foreach (var credData in credForUser)
                                {

                                    // Same eight fields per credential and same date format as the
                                    // current-service export, so both produce the same layout.
                                    lineOutput.Append((credData.Enabled) ? "true\t" : "false\t");
                                    lineOutput.Append((credData.ValidFromSpecified) ? (credData.ValidFrom.ToString("MMM dd, yyyy HH:mm:ss:fff") + "\t") : "\t");
                                    lineOutput.Append((credData.ValidToSpecified) ? (credData.ValidTo.ToString("MMM dd, yyyy HH:mm:ss:fff") + "\t") : "\t");

                                    //Card Number
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "CardNr");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //HID Number Data
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "Card");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //PIN
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "PIN");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //ID
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "Card");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");

                                    //FacilityCode
                                    id = null;
                                    id = credData.IdData.FirstOrDefault(ufn => ufn.Name == "FacilityCode");
                                    lineOutput.Append((id != null) ? (id.Value + "\t") : "\t");
                                }
                            }

                            // One CR LF-terminated line per user, even when the user has no
                            // credentials.
                            fileContents.Append(lineOutput.ToString() + "\r\n");

                        }

                    }

                    // Rewritten after every batch with the accumulated text; the final pass holds
                    // all users.
                    using (StreamWriter OutputFile = new StreamWriter(filename))
                    {
                        OutputFile.Write(fileContents.ToString());
                    }

                } while (nextBatchToken != string.Empty && nextBatchToken != null);

            }
            catch (Exception e)
            {
                // Logged and swallowed; the caller cannot tell a partial export from a complete
                // one.
                IS2000Common.Logger.Instance.LogException(ISLoggingLevel.Exception, e);
            }

        }

        /// <summary>
        /// Returns true only when each given user exists in Axis by token and each of its
        /// credentials exists in Axis, keyed by card number, with exactly the access profiles
        /// derived from the user's levels. An empty list returns true, and service exceptions are
        /// not caught here.
        /// </summary>
        internal bool CheckSyncStateUsers(List<ISUser> users)
        {
            List<AxisInterface.UserService.User> usersFromAxis = new List<AxisInterface.UserService.User>();
            List<AxisInterface.PACSAxisService.Credential> credentialsFromAxis = new List<AxisInterface.PACSAxisService.Credential>();
            List<AxisInterface.PACSAxisService.CredentialAccessProfile> credentialsAccessProfileFromAxis = new List<AxisInterface.PACSAxisService.CredentialAccessProfile>();
            List<AxisInterface.PACSAxisService.AccessProfile> AccessLevelList = new List<AxisInterface.PACSAxisService.AccessProfile>();
            AxisInterface.PACSAxisService.AccessProfile[] accessProfiles;

            string nextToken = null;

            AxisInterface.UserService.User[] users1;
            AxisInterface.PACSAxisService.Credential[] credential1;

            //Gets user data and populates list
            do
            {
                // The limit argument is null, so batch size is left to the service. Paging stops
                // on a null or empty continuation token.
                nextToken = _userService.GetUserList(null, nextToken, out users1);
                usersFromAxis.AddRange(users1);
            } while (nextToken != null && nextToken != string.Empty);

            nextToken = null;

            //gets credential data and populates list
            do
            {
                // All credentials are loaded up front so that each local card can be matched in
                // memory without further calls.
                nextToken = _pacsAxisService.GetCredentialList(null, nextToken, out credential1);
                credentialsFromAxis.AddRange(credential1);
            } while (nextToken != null && nextToken != string.Empty);

            nextToken = null;

            // Gets Access Level Data and populates list
            do
            {
                // A null or empty batch is simply skipped. Only the continuation token decides
                // when paging ends.
                nextToken = _pacsAxisService.GetAccessProfileList(null, nextToken, out accessProfiles);

                if (accessProfiles != null && accessProfiles.Count() > 0)
                {
                    AccessLevelList.AddRange(accessProfiles);
                }
            } while (nextToken != null && nextToken != string.Empty);

            foreach (ISUser user in users)
            {
                // Users are matched on token, and the first local user not found in Axis ends the
                // check with false.
                var axisUser = usersFromAxis.FirstOrDefault(a => a.token == user.Token);
                // Despite its name, this list holds the profiles expected for the current user. It
                // is cleared so that each user's set comes only from that user's own levels.
                credentialsAccessProfileFromAxis.Clear();

                if (axisUser != null)
                {
                    
                    #region Access Profile Population

                    // Each level N may map to "Access_Level_N_Door1" and "Access_Level_N_Door2",
                    // and only those present in Axis are expected. For example, level 3 with only
                    // Access_Level_3_Door1 in Axis yields just that profile, and a level with
                    // neither yields nothing.
                    foreach (ushort tempACL in user.AccessLevels)
                    {
                        if (AccessLevelList.Any(a => a.token == "Access_Level_" + tempACL.ToString() + "_Door1"))
                        {
                            credentialsAccessProfileFromAxis.Add(
                                new AxisInterface.PACSAxisService.CredentialAccessProfile()
                            {
                                AccessProfile = "Access_Level_" + tempACL.ToString() + "_Door1",
                            });
                        }

                        if (AccessLevelList.Any(a => a.token == "Access_Level_" + tempACL.ToString() + "_Door2"))
                        {
                            credentialsAccessProfileFromAxis.Add(
                                new AxisInterface.PACSAxisService.CredentialAccessProfile()
                                {
                                    AccessProfile = "Access_Level_" + tempACL.ToString() + "_Door2",
                                });
                        }
                    }
                    #endregion

                    //compares credentials
                    foreach (ISCredential cred in user.Credentials)
                    {
                        // A local credential is matched by its card number's text against the Axis
                        // credential token. One with no match falls through to return false.
                        var credentialToCheck = credentialsFromAxis.FirstOrDefault(c => c.token == cred.CardNumber.ToString());

                        if (credentialToCheck != null)
                        {
                            var audit = credentialToCheck.CredentialAccessProfile;

                            // The two Except calls test set equality of profile names in both
                            // directions, so order and duplicates are ignored: {A, A, B} matches
                            // {B, A}, but {A} does not match {A, B}.
                            if((audit.Select(e => e.AccessProfile).Except(credentialsAccessProfileFromAxis.Select(b => b.AccessProfile)).Count() == 0) &&
                               (credentialsAccessProfileFromAxis.Select(e => e.AccessProfile).Except(audit.Select(b => b.AccessProfile)).Count() == 0))
                            {
                                // A matching credential moves on to the next one. A user with no
                                // credentials passes without any comparison.
                                continue;
                            }
                        }

                        return false;
                    }
                }
                else
                {
                    // An unknown user token fails the whole check immediately, and users after it
                    // are not examined.
                    return false;
                }

            }

            // Reached only when every user and every credential matched; an empty user list
            // reaches it directly.
            return true; 
        }
    }
}
