/*
 * Pushes personnel and access-level data from the host system to an Axis panel over SOAP and
 * reports each outcome as an ISMessage through EventAvailable. The full user download builds the
 * wanted credential set from ISUser records, pages through the credentials already on the panel,
 * deletes those not wanted, drops those already identical, and writes the rest in chunks of 20.
 * The access-level downloads turn each AxisAccessLevel into an access profile whose policies bind
 * door access points to time schedules, also sent 20 at a time. The clear routines page through
 * the panel and delete every credential and then every user. The clear, compare and access-level
 * routines each come in a PACSAxisService and a PACSServiceLegacy form, the full user download
 * uses the legacy proxy, and the AxisManager credential registry is updated as credentials are
 * added or removed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Timers;
using System.Web;
using System.Xml.Linq;
using System.Xml.XPath;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace AxisInterface
{
    /// <summary>
    /// This class handles communication with Axis A1001 and A1002 panels via the SOAP protocol.
    /// Either the legacyPACS or PACSAxis API can be chosen.
    /// </summary>
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Send a full user download to the controller
        /// </summary>
        /// <param name="users">A list of IsUser's to download</param>
        private void FullDownloadUsersLegacy(List<ISUser> users)
        {
            // Stays true unless an exception reaches the catch, and only picks SE062 or SE063;
            // unlike the access-level downloads, the tokens returned by SetCredential are not
            // checked against those sent.
            bool success = true;
            List<string> usersKept = new List<string>();
            // Rebuilt for each user and shared by all of that user's credentials; each credential
            // takes its own copy through ToArray, so clearing it for the next user leaves
            // credentials already built untouched.
            List<PACSServiceLegacy.CredentialAccessProfile> CAP = new List<PACSServiceLegacy.CredentialAccessProfile>();
            // Keyed by credential token; it starts as the full wanted set and the validation pass
            // shrinks it to those that must be written. Two cards that yield the same token make
            // Dictionary.Add throw, which ends the whole download as a failure.
            Dictionary<string, PACSServiceLegacy.Credential> existingCreds = new Dictionary<string, PACSServiceLegacy.Credential>();
            List<PACSServiceLegacy.IdData> idData = new List<PACSServiceLegacy.IdData>();
            List<PACSServiceLegacy.Attribute> attributes = new List<PACSServiceLegacy.Attribute>();
            List<ulong> newCards = new List<ulong>();
            // Tokens found on the panel that are not in the wanted set; filled during validation
            // and deleted in one call afterwards.
            List<string> removeCredentials = new List<string>();
            Stopwatch sw = new Stopwatch();

            try
            {
                sw.Restart();
                foreach (ISUser user in users)
                {
                    usersKept.Add(user.Token);
                    CAP.Clear();
                    idData.Clear();
                    attributes.Clear();

                    // Each access level ID becomes a reference to the profile token that
                    // BulkAddOrModifyAccessLevel creates, e.g. level 7 gives "Access_Level_7", so
                    // the two downloads must keep the same naming. A user with no access levels
                    // gets credentials with an empty profile array.
                    foreach (ushort id in user.AccessLevels)
                    {
                        CAP.Add(new PACSServiceLegacy.CredentialAccessProfile()
                        {
                            AccessProfile = "Access_Level_" + id.ToString()
                        });
                    }

                    foreach (ISCredential card in user.Credentials)
                    {
                        newCards.Add(card.CardNumber);
                        // Reset for every card because each credential receives its own arrays
                        // from ToArray further down.
                        idData.Clear();
                        attributes.Clear();

                        PACSServiceLegacy.Credential newCred = new PACSServiceLegacy.Credential();
                        newCred.Enabled = card.CardActive;
                        // DateTime.MinValue stands for no date; leaving ValidFromSpecified false
                        // keeps the XML serializer from sending ValidFrom, and CredEqualsLegacy
                        // compares the flag as well.
                        if (card.ActivationDate != DateTime.MinValue)
                        {
                            newCred.ValidFrom = card.ActivationDate;
                            newCred.ValidFromSpecified = true;
                        }

                        if (card.ExpirationDate != DateTime.MinValue)
                        {
                            newCred.ValidTo = card.ExpirationDate;
                            newCred.ValidToSpecified = true;
                        }

                        if (!string.IsNullOrEmpty(card.PIN))
                        {
                            idData.Add(new PACSServiceLegacy.IdData()
                            {
                                Name = "PIN",
                                Value = card.PIN
                            });
                        }

                        // A card number of 0 counts as absent, both here and when choosing the
                        // token below.
                        if (card.CardNumber != 0)
                        {
                            idData.Add(new PACSServiceLegacy.IdData()
                            {
                                Name = "CardNr",
                                Value = card.CardNumber.ToString()
                            });
                        }

                        // The raw card value is sent whenever it is not the empty string,
                        // alongside CardNr if both exist.
                        if (card.CardRaw != string.Empty)
                        {
                            idData.Add(new PACSServiceLegacy.IdData()
                            {
                                Name = "Card",
                                Value = card.CardRaw
                            });
                        }

                        // The facility code is sent only when it is non-zero and the controller's
                        // UseFacilityCode setting is on.
                        if (card.FacilityCode != 0 && UseFacilityCode)
                        {
                            idData.Add(new PACSServiceLegacy.IdData()
                            {
                                Name = "FacilityCode",
                                Value = card.FacilityCode.ToString()
                            });
                        }

                        // ADA cards get the ExtendedAccessTime attribute with no value;
                        // CredEqualsLegacy compares both Name and Value, so the panel copy must
                        // also have no value to count as equal.
                        if (card.ADA)
                        {
                            attributes.Add(new PACSServiceLegacy.Attribute()
                            {
                                Name = "ExtendedAccessTime"
                            });
                        }

                        // VIP is always sent as "1" or "0", so every credential carries at least
                        // one IdData entry.
                        PACSServiceLegacy.IdData vip = new PACSServiceLegacy.IdData()
                        {
                            Name = "VIP",
                            Value = card.VIP ? "1" : "0"
                        };
                        idData.Add(vip);

                        newCred.IdData = idData.ToArray();
                        newCred.Attribute = attributes.ToArray();
                        // The token is the card number in decimal when non-zero, otherwise the raw
                        // card value: CardNumber 12345 gives "12345", CardNumber 0 with CardRaw
                        // "ABC" gives "ABC". Panel credentials are matched by this token, so
                        // changing the rule makes every existing credential look extraneous, which
                        // removes it and writes it again.
                        newCred.token = card.CardNumber != 0 ? card.CardNumber.ToString() : card.CardRaw;
                        newCred.Status = PACSServiceLegacy.CredentialStatusEnum.Enabled;
                        newCred.CredentialAccessProfile = CAP.ToArray();

                        //Keep track of new creds for later add/modify
                        existingCreds.Add(newCred.token, newCred);
                        // Registers the token with AxisManager as soon as the credential is built,
                        // before anything is written to the panel.
                        AxisManager.Instance.AddCredentialInfo(newCred.token, card.CardNumber != 0 ? card.CardNumber.ToString() : card.CardRaw);
                    }
                }
                sw.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Full, string.Format("{0} - {1} - FullDownloadUsers() Generated {2} Credentials : {3}ms",
                                                                                  DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"),
                                                                                  Address, 
                                                                                  existingCreds.Count, 
                                                                                  sw.ElapsedMilliseconds));

                #region Validate Existing Credentials

                // Every panel credential is either marked for removal when its token is not
                // wanted, or, when CredEqualsLegacy finds it identical, dropped from existingCreds
                // so it is not rewritten. A wanted token whose content differs stays in
                // existingCreds and is overwritten by SetCredential later.
                sw.Restart();
                string token = null;
                int credCount = 0;
                do
                {
                    PACSServiceLegacy.Credential[] creds = null;
                    // Asks for up to 200 credentials after the given token; the returned token
                    // continues paging, and null or empty ends the loop.
                    token = _pacsServiceLegacy.GetCredentialList(200, token, out creds);

                    // A page can come back null; credCount adds up only the credentials actually
                    // retrieved, for the log line.
                    if(creds != null)
                    {
                        credCount += creds.Length;
                        foreach (PACSServiceLegacy.Credential cred in creds)
                        {
                            //Purge extraneous pre-existing creds
                            if (!existingCreds.ContainsKey(cred.token))
                            {
                                removeCredentials.Add(cred.token);
                                AxisManager.Instance.RemoveCredentialInfo(cred.token);
                            }
                            else if (CredEqualsLegacy(existingCreds[cred.token], cred))
                            {
                                //Cred already exists in panel and doesn't need to be updated
                                existingCreds.Remove(cred.token);
                            }
                        }
                    }

                } while (!string.IsNullOrEmpty(token));
                sw.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Full, string.Format("{0} - {1}  - FullDownloadUsers() Retrieved {2}  Credentials : {3}ms",
                                                                                  DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"),
                                                                                  Address,
                                                                                  credCount,
                                                                                  sw.ElapsedMilliseconds));
                #endregion
                
                #region Remove Unwanted Credentials

                sw.Restart();
                //Remove the extraneous pre-existing creds
                token = null;
                // Skips the service call when nothing is extraneous; otherwise every extraneous
                // token goes in a single request.
                if(removeCredentials.Count > 0)
                    _pacsServiceLegacy.RemoveCredential(removeCredentials.ToArray());

                sw.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Full, string.Format("{0} - {1} - FullDownloadUsers() Removed {2} credentials from panel : {3}ms",
                                                                                  DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"),
                                                                                  Address,
                                                                                  removeCredentials.Count,
                                                                                  sw.ElapsedMilliseconds));

                #endregion

                #region Update Credentials to Panel

                sw.Restart();
                // At this point existingCreds holds only new credentials and those whose panel
                // copy differs.
                List<PACSServiceLegacy.Credential> toUpdate = existingCreds.Values.ToList();
                List<string> credsResult = new List<string>();
                int listIdx = 0;
                int numCreds = 0;
                // The guard keeps SetCredential from being called with an empty array when the
                // panel already matches.
                if (toUpdate.Count > 0)
                {
                    Stopwatch sw2 = new Stopwatch();
                    do
                    {
                        sw2.Restart();
                        // Each chunk is 20 or whatever remains: with 45 credentials listIdx goes
                        // 0, 20, 40, 45 and the chunks are 20, 20 and 5.
                        numCreds = (listIdx + 20) > toUpdate.Count ? toUpdate.Count - listIdx : 20;
                        // The tokens returned per chunk are collected only to count them for the
                        // log.
                        credsResult.AddRange(_pacsServiceLegacy.SetCredential(toUpdate.GetRange(listIdx, numCreds).ToArray()));
                        listIdx += numCreds;
                        sw2.Stop();
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Full, string.Format("{0} - {1} - FullDownloadUsers() Downloaded chunk of {2} credentials : {3}ms",
                                                                                   DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"),
                                                                                   Address,
                                                                                   numCreds,
                                                                                   sw2.ElapsedMilliseconds));

                    } while (listIdx < toUpdate.Count);
                }
                sw.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Full, string.Format("{0} - {1} - FullDownloadUsers() Downloaded {2} credentials : {3}ms",
                                                                                   DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"),
                                                                                   Address,
                                                                                   credsResult.Count,
                                                                                   sw.ElapsedMilliseconds));
                sw.Restart();

                #endregion
            }
            catch (Exception e)
            {
                success = false;
                // Any exception stops the remaining steps; a failure while removing means no
                // credentials are written, and a failure in a later chunk leaves earlier chunks
                // already on the panel.
                Logger.Instance.LogException(ISLoggingLevel.Basic, "Controller " + Address, "AddOrModifyUser()", e);
            }
            finally
            {
                // Runs on success and failure alike, before the result message is built and
                // raised.
                AxisManager.Instance.CompletedPersonnelDownload();
            }
            ISMessage m = new ISMessage();

            m.ControllerID = _controllerID;
            m.CommandType = ISCommandType.Users;
            m.IPAddress = Address;
            m.PointType = ISPoint.Controller;
            
            // Uses the server's local clock when UseServerTime is set, otherwise converts UTC now
            // through the controller's POSIX time zone string and DST flag.
            string timestamp = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

            // Each result is a pipe-separated line of event code, timestamp, controller ID,
            // "CONTROLLER", an empty field and 0, stored under a fresh GUID key.
            if (success)
                m.results.Add(Guid.NewGuid().ToString(), "SE062|" + timestamp + "|" + _controllerID.ToString() + "|CONTROLLER||0"); //Download Complete
            else
                m.results.Add(Guid.NewGuid().ToString(), "SE063|" + timestamp + "|" + _controllerID.ToString() + "|CONTROLLER||0"); // Download Failure

            // Credential statistics are added as a second result only when GetCredentialStats
            // returns text.
            string totalCreds = this.GetCredentialStats();

            if (!string.IsNullOrEmpty(totalCreds))
            {
                m.results.Add(Guid.NewGuid().ToString(), totalCreds);
            }

            // The message carries the controller as sender so listeners can tell which panel
            // reported.
            this.EventAvailable(this, new ISMessageArgs()
            {
                message = m
            });
        }

        /// <summary>
        /// Returns true only when two credentials match on enabled state, token, validity dates,
        /// access profiles, id data and attributes. Credential validity is compared by UTC calendar
        /// day, so ValidFrom values at 09:00 and 17:00 UTC on the same day are equal, while access
        /// profile dates below are compared to the exact instant.
        /// </summary>
        private bool CredEquals(PACSAxisService.Credential cred1, PACSAxisService.Credential cred2)
        {
            if (cred1.Enabled != cred2.Enabled)
                return false;
            if (cred1.token != cred2.token)
                return false;
            if (cred1.ValidFromSpecified != cred2.ValidFromSpecified ||
               cred1.ValidFrom.ToUniversalTime().Date != cred2.ValidFrom.ToUniversalTime().Date)
                return false;
            if (cred1.ValidToSpecified != cred2.ValidToSpecified ||
               cred1.ValidTo.ToUniversalTime().Date != cred2.ValidTo.ToUniversalTime().Date)
                return false;

            // Null arrays are replaced in place on both arguments, so null and empty count as
            // equal and the caller's objects come back with empty arrays.
            if (cred1.CredentialAccessProfile == null)
                cred1.CredentialAccessProfile = new PACSAxisService.CredentialAccessProfile[0];
            if (cred2.CredentialAccessProfile == null)
                cred2.CredentialAccessProfile = new PACSAxisService.CredentialAccessProfile[0];

            // Equal lengths plus a match in cred2 for every element of cred1, so element order
            // does not matter.
            if (cred1.CredentialAccessProfile.Length != cred2.CredentialAccessProfile.Length)
                return false;
            foreach (var cap in cred1.CredentialAccessProfile)
            {
                // A profile matches on its name, both Specified flags and the exact UTC ValidFrom
                // and ValidTo values.
                if (!cred2.CredentialAccessProfile.Any(c => c.AccessProfile == cap.AccessProfile &&
                                                 c.ValidFromSpecified == cap.ValidFromSpecified &&
                                                 c.ValidToSpecified == cap.ValidToSpecified &&
                                                 c.ValidTo.ToUniversalTime() == cap.ValidTo.ToUniversalTime() &&
                                                 c.ValidFrom.ToUniversalTime() == cap.ValidFrom.ToUniversalTime()))
                    return false;
            }

            if (cred1.IdData == null)
                cred1.IdData = new PACSAxisService.IdData[0];
            if (cred2.IdData == null)
                cred2.IdData = new PACSAxisService.IdData[0];
            if (cred1.IdData.Length != cred2.IdData.Length)
                return false;
            foreach (var data in cred1.IdData)
            {
                // Names and values are compared as exact strings, so a CardNr of "012345" differs
                // from "12345".
                if (!cred2.IdData.Any(d => d.Name == data.Name && d.Value == data.Value))
                    return false;
            }

            if (cred1.Attribute == null)
                cred1.Attribute = new PACSAxisService.Attribute[0];
            if (cred2.Attribute == null)
                cred2.Attribute = new PACSAxisService.Attribute[0];
            if (cred1.Attribute.Length != cred2.Attribute.Length)
                return false;
            foreach (var credAttribute in cred1.Attribute)
            {
                // Attributes must match on both Name and Value, with null equal only to null.
                if (!cred2.Attribute.Any(a => a.Name == credAttribute.Name && a.Value == credAttribute.Value))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// This is the same comparison for the legacy API's types.
        /// </summary>
        private bool CredEqualsLegacy(PACSServiceLegacy.Credential cred1, PACSServiceLegacy.Credential cred2)
        {
            // FullDownloadUsersLegacy passes the locally built credential first and the panel's
            // copy second, so the null-to-empty replacement below can also alter the credential
            // received from the panel.
            if (cred1.Enabled != cred2.Enabled)
                return false;
            if (cred1.token != cred2.token)
                return false;
            if (cred1.ValidFromSpecified != cred2.ValidFromSpecified ||
               cred1.ValidFrom.ToUniversalTime().Date != cred2.ValidFrom.ToUniversalTime().Date)
                return false;
            if (cred1.ValidToSpecified != cred2.ValidToSpecified ||
               cred1.ValidTo.ToUniversalTime().Date != cred2.ValidTo.ToUniversalTime().Date)
                return false;

            if (cred1.CredentialAccessProfile == null)
                cred1.CredentialAccessProfile = new PACSServiceLegacy.CredentialAccessProfile[0];
            if (cred2.CredentialAccessProfile == null)
                cred2.CredentialAccessProfile = new PACSServiceLegacy.CredentialAccessProfile[0];

            if (cred1.CredentialAccessProfile.Length != cred2.CredentialAccessProfile.Length)
                return false;
            foreach (var cap in cred1.CredentialAccessProfile)
            {
                if (!cred2.CredentialAccessProfile.Any(c => c.AccessProfile == cap.AccessProfile &&
                                                 c.ValidFromSpecified == cap.ValidFromSpecified &&
                                                 c.ValidToSpecified == cap.ValidToSpecified &&
                                                 c.ValidTo.ToUniversalTime() == cap.ValidTo.ToUniversalTime() &&
                                                 c.ValidFrom.ToUniversalTime() == cap.ValidFrom.ToUniversalTime()))
                    return false;
            }

            if (cred1.IdData == null)
                cred1.IdData = new PACSServiceLegacy.IdData[0];
            if (cred2.IdData == null)
                cred2.IdData = new PACSServiceLegacy.IdData[0];
            if (cred1.IdData.Length != cred2.IdData.Length)
                return false;
            foreach (var data in cred1.IdData)
            {
                if (!cred2.IdData.Any(d => d.Name == data.Name && d.Value == data.Value))
                    return false;
            }

            if (cred1.Attribute == null)
                cred1.Attribute = new PACSServiceLegacy.Attribute[0];
            if (cred2.Attribute == null)
                cred2.Attribute = new PACSServiceLegacy.Attribute[0];
            if (cred1.Attribute.Length != cred2.Attribute.Length)
                return false;
            foreach (var credAttribute in cred1.Attribute)
            {
                if (!cred2.Attribute.Any(a => a.Name == credAttribute.Name && a.Value == credAttribute.Value))
                    return false;
            }
            return true;
        }
      
        /// <summary>
        /// Clear all users from the Axis controller
        /// </summary>
        private void ClearUsers()
        {
            // Deletes page by page, first every credential and then every user. A failure is only
            // logged: no event is raised, and whatever was deleted before the failure stays
            // deleted.
            try
            {
                UserService.UserInfo[] users = null;
                string token = null;
                List<string> credsToRemove = new List<string>();
                PACSAxisService.Credential[] creds = null;

                //Remove all users
                do
                {
                    credsToRemove.Clear();
                    // Each page's tokens are also removed from the AxisManager registry before the
                    // delete request is sent.
                    token = _pacsAxisService.GetCredentialList(200, token, out creds);
                    if (creds != null)
                    foreach (PACSAxisService.Credential cred in creds)
                    {
                        credsToRemove.Add(cred.token);
                        AxisManager.Instance.RemoveCredentialInfo(cred.token);
                    }
                        
                    // Called once per page, with an empty array when the page returned no
                    // credentials.
                    _pacsAxisService.RemoveCredential(credsToRemove.ToArray());

                } while (token != null && token != string.Empty);

                token = null;
                credsToRemove.Clear();
                // The same list is reused to gather user tokens, one page of up to 200 users per
                // RemoveUser call.
                do
                {
                    credsToRemove.Clear();
                    token = _userService.GetUserInfoList(200, token, out users);

                    foreach (UserService.UserInfo user in users)
                    {
                        credsToRemove.Add(user.token);
                    }

                    _userService.RemoveUser(credsToRemove.ToArray());
                } while (token != null && token != string.Empty);
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.Basic, "Controller " + Address, "ClearUsers()", e);
            }
        }

        /// <summary>
        /// Clear all users from the Axis controller
        /// </summary>
        private void ClearUsersLegacy()
        {
            // Follows ClearUsers through the legacy credential proxy; users are still removed
            // through the same _userService as in ClearUsers.
            try
            {
                UserService.UserInfo[] users = null;
                string token = null;
                List<string> credsToRemove = new List<string>();
                PACSServiceLegacy.Credential[] creds = null;

                //Remove all users
                do
                {
                    credsToRemove.Clear();
                    // Up to 200 credentials per page, each page deleted before the next token is
                    // used.
                    token = _pacsServiceLegacy.GetCredentialList(200, token, out creds);
                    foreach (PACSServiceLegacy.Credential cred in creds)
                    {
                        credsToRemove.Add(cred.token);
                        AxisManager.Instance.RemoveCredentialInfo(cred.token);
                    }

                    _pacsServiceLegacy.RemoveCredential(credsToRemove.ToArray());

                } while (token != null && token != string.Empty);

                token = null;
                credsToRemove.Clear();
                do
                {
                    credsToRemove.Clear();
                    // The user phase starts only once the credential paging has returned a null or
                    // empty token.
                    token = _userService.GetUserInfoList(200, token, out users);

                    foreach (UserService.UserInfo user in users)
                    {
                        credsToRemove.Add(user.token);
                    }

                    _userService.RemoveUser(credsToRemove.ToArray());
                } while (token != null && token != string.Empty);
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.Basic, "Controller " + Address, "ClearUsers()", e);
            }
        }

        
        /// <summary>
        /// Send a bulk access level/door relationship download
        /// </summary>
        /// <param name="acl">The list of access levels to bulk download</param>
        private void BulkAddOrModifyAccessLevel(List<AxisAccessLevel> acl)
        {
            List<PACSAxisService.AccessPolicy> accessPolicies = new List<PACSAxisService.AccessPolicy>();
            List<PACSAxisService.AccessProfile> accessProfiles = new List<PACSAxisService.AccessProfile>();
            List<string> response = new List<string>();
            PACSAxisService.AccessProfile newProfile;
            bool success = true;
            // Maps door ID to the time schedule IDs it is allowed, the inverse of TimeAndDoors,
            // and is cleared for each access level.
            Dictionary<ushort, List<ushort>> doorTimes = new Dictionary<ushort, List<ushort>>();

            try
            {
                foreach (AxisAccessLevel ac in acl)
                {
                    doorTimes.Clear();
                    accessPolicies = new List<PACSAxisService.AccessPolicy>();
                    newProfile = new PACSAxisService.AccessProfile();
                    newProfile.Enabled = true;

                    // Inverts time-to-doors into door-to-times: TimeAndDoors {1: [10, 11], 2:
                    // [10]} becomes {10: [1, 2], 11: [1]}.
                    foreach(ushort timeID in ac.TimeAndDoors.Keys)
                    {
                        foreach(ushort doorID in ac.TimeAndDoors[timeID])
                        {
                            if (doorTimes.ContainsKey(doorID))
                                doorTimes[doorID].Add(timeID);
                            else
                                doorTimes.Add(doorID, new List<ushort>() { timeID });
                        }
                    }

                    accessPolicies = new List<PACSAxisService.AccessPolicy>();
                                        
                    foreach(ushort doorID in doorTimes.Keys)
                    {
                        List<string> times = new List<string>();
                        // Turns the door ID into the panel's door token, which is then matched
                        // against each access point's Entity.
                        string door = PointIDToToken(doorID, TokenType.Door, TokenType.Door);
                        // Each time ID contributes three schedule tokens, so door 10 above gets
                        // time_schedule_1, holiday_time_schedule_1,
                        // holiday_additive_time_schedule_1 and the same three for 2.
                        foreach(ushort timeID in doorTimes[doorID])
                        {
                            times.Add(string.Format("time_schedule_{0}", timeID));
                            times.Add(string.Format("holiday_time_schedule_{0}", timeID));
                            times.Add(string.Format("holiday_additive_time_schedule_{0}", timeID));
                        }
                        
                        // Every access point on the door gets its own policy with the same
                        // schedules; a door with no matching access point adds no policy and no
                        // error.
                        foreach (PACSAxisService.AccessPoint ap in _accessPoints)
                        {
                            if (ap.Entity == door)
                            {
                                PACSAxisService.AccessPolicy newPolicy = new PACSAxisService.AccessPolicy();
                                newPolicy.AccessPoint = ap.token;
                                newPolicy.Schedule = times.ToArray();
                                accessPolicies.Add(newPolicy);
                            }
                        }
                    }

                    newProfile = new PACSAxisService.AccessProfile(); //Seems silly to have to do this to clear the old one out, but yes we do.
                    newProfile.Enabled = true;
                    // Shares the Access_Level_<id> token the credentials reference, so sending the
                    // same ID again replaces that profile.
                    newProfile.token = "Access_Level_" + ac.AccessLevelID.ToString();
                    // The profile itself is always active; access is limited by the schedules on
                    // each policy.
                    newProfile.Schedule = new string[] { "standard_always" };
                    // An empty name falls back to the ID, e.g. AccessLevelID 5 gives "Access Level
                    // 5", and name and description are cut to 63 characters.
                    newProfile.Name = (ac.Name == string.Empty ? "Access Level " + ac.AccessLevelID.ToString() : ac.Name).TruncateToLength(63); 
                    newProfile.Description = ac.Description.TruncateToLength(63);
                    newProfile.AccessPolicy = accessPolicies.ToArray();

                    accessProfiles.Add(newProfile);
                }

                List<string> result = new List<string>();
                int listIdx = 0;
                int numAccessProfiles = 0;
                if (accessProfiles.Count > 0)
                {
                    do
                    {
                        // Chunks of 20 computed exactly as in the credential download.
                        numAccessProfiles = (listIdx + 20) > accessProfiles.Count ? accessProfiles.Count - listIdx : 20;
                        result.AddRange(_pacsAxisService.SetAccessProfile(accessProfiles.GetRange(listIdx, numAccessProfiles).ToArray()));
                        listIdx += numAccessProfiles;

                    } while (listIdx < accessProfiles.Count);
                }
                // Success requires every profile token to appear in the combined results; the
                // first missing one marks failure. An empty list sends nothing and reports
                // success.
                foreach (var ac in accessProfiles)
                {
                    if (!result.Contains(ac.token))
                    {
                        success = false;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                success = false;
                // An exception reports failure but leaves chunks already sent on the panel.
                Logger.Instance.LogException(ISLoggingLevel.Basic, "Controller " + Address, "BulkAddOrModifyAccessLevel()", e);
            }

            // Unlike the user download, no credential statistics are attached and no AxisManager
            // completion call is made.
            ISMessage m = new ISMessage();
            m.ControllerID = _controllerID;
            m.CommandType = ISCommandType.AccessLevelDownload;
            m.IPAddress = Address;
            m.PointType = ISPoint.Controller;

            string timestamp = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

            if (success)
                m.results.Add(Guid.NewGuid().ToString(), "SE068|" + timestamp + "|" + _controllerID.ToString() + "|CONTROLLER||0"); //Download complete
            else
                m.results.Add(Guid.NewGuid().ToString(), "SE069|" + timestamp + "|" + _controllerID.ToString() + "|CONTROLLER||0"); //Download failed

            this.EventAvailable(this, new ISMessageArgs()
            {
                message = m
            });
        }

        /// <summary>
        /// Send a bulk access level/door relationship download to the panel via legacy API
        /// </summary>
        /// <param name="acl">The list of access levels to bulk download</param>
        private void BulkAddOrModifyAccessLevelLegacy(List<AxisAccessLevel> acl)
        {
            // Same steps as BulkAddOrModifyAccessLevel, using the legacy proxy types and the
            // legacy access point list.
            List<PACSServiceLegacy.AccessPolicy> accessPolicies = new List<PACSServiceLegacy.AccessPolicy>();
            List<PACSServiceLegacy.AccessProfile> accessProfiles = new List<PACSServiceLegacy.AccessProfile>();
            List<string> response = new List<string>();
            PACSServiceLegacy.AccessProfile newProfile;
            bool success = true;
            Dictionary<ushort, List<ushort>> doorTimes = new Dictionary<ushort, List<ushort>>();

            try
            {
                foreach (AxisAccessLevel ac in acl)
                {
                    doorTimes.Clear();
                    accessPolicies = new List<PACSServiceLegacy.AccessPolicy>();
                    newProfile = new PACSServiceLegacy.AccessProfile();
                    newProfile.Enabled = true;

                    foreach (ushort timeID in ac.TimeAndDoors.Keys)
                    {
                        foreach (ushort doorID in ac.TimeAndDoors[timeID])
                        {
                            if (doorTimes.ContainsKey(doorID))
                                doorTimes[doorID].Add(timeID);
                            else
                                doorTimes.Add(doorID, new List<ushort>() { timeID });
                        }
                    }

                    accessPolicies = new List<PACSServiceLegacy.AccessPolicy>();

                    foreach (ushort doorID in doorTimes.Keys)
                    {
                        List<string> times = new List<string>();
                        // The legacy token lookup is used so the door token matches the Entity
                        // values in _accessPointsLegacy.
                        string door = PointIDToTokenLegacy(doorID, TokenType.Door, TokenType.Door);
                        foreach (ushort timeID in doorTimes[doorID])
                        {
                            times.Add(string.Format("time_schedule_{0}", timeID));
                            times.Add(string.Format("holiday_time_schedule_{0}", timeID));
                            times.Add(string.Format("holiday_additive_time_schedule_{0}", timeID));
                        }

                        // Access points come from _accessPointsLegacy, so doors missing from that
                        // list get no policy.
                        foreach (PACSServiceLegacy.AccessPoint ap in _accessPointsLegacy)
                        {
                            if (ap.Entity == door)
                            {
                                PACSServiceLegacy.AccessPolicy newPolicy = new PACSServiceLegacy.AccessPolicy();
                                newPolicy.AccessPoint = ap.token;
                                newPolicy.Schedule = times.ToArray();
                                accessPolicies.Add(newPolicy);
                            }
                        }
                    }

                    newProfile = new PACSServiceLegacy.AccessProfile(); //Seems silly to have to do this to clear the old one out, but yes we do.
                    newProfile.Enabled = true;
                    newProfile.token = "Access_Level_" + ac.AccessLevelID.ToString();
                    newProfile.Schedule = new string[] { "standard_always" };
                    newProfile.Name = (ac.Name == string.Empty ? "Access Level " + ac.AccessLevelID.ToString() : ac.Name).TruncateToLength(63);
                    newProfile.Description = ac.Description.TruncateToLength(63);
                    newProfile.AccessPolicy = accessPolicies.ToArray();

                    accessProfiles.Add(newProfile);
                }

                List<string> result = new List<string>();
                int listIdx = 0;
                int numAccessProfiles = 0;
                if (accessProfiles.Count > 0)
                {
                    do
                    {
                        // Each chunk is 20 profiles or the remainder, sent through the legacy
                        // SetAccessProfile.
                        numAccessProfiles = (listIdx + 20) > accessProfiles.Count ? accessProfiles.Count - listIdx : 20;
                        result.AddRange(_pacsServiceLegacy.SetAccessProfile(accessProfiles.GetRange(listIdx, numAccessProfiles).ToArray()));
                        listIdx += numAccessProfiles;

                    } while (listIdx < accessProfiles.Count);
                }
                // The legacy result tokens must contain every profile token sent for the download
                // to count as complete.
                foreach (var ac in accessProfiles)
                {
                    if (!result.Contains(ac.token))
                    {
                        success = false;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                success = false;
                Logger.Instance.LogException(ISLoggingLevel.Basic, "Controller " + Address, "BulkAddOrModifyAccessLevel()", e);
            }

            ISMessage m = new ISMessage();
            m.ControllerID = _controllerID;
            m.CommandType = ISCommandType.AccessLevelDownload;
            m.IPAddress = Address;
            m.PointType = ISPoint.Controller;

            // Timestamp chosen exactly as in the other downloads: server clock or the controller's
            // POSIX time zone.
            string timestamp = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

            if (success)
                m.results.Add(Guid.NewGuid().ToString(), "SE068|" + timestamp + "|" + _controllerID.ToString() + "|CONTROLLER||0"); //Download complete
            else
                m.results.Add(Guid.NewGuid().ToString(), "SE069|" + timestamp + "|" + _controllerID.ToString() + "|CONTROLLER||0"); //Download failed

            this.EventAvailable(this, new ISMessageArgs()
            {
                message = m
            });    
        }
    }
}
