/*
 * Reads door states from an Axis panel and keeps the panel's credential list in line with the
 * host's users, each as a pair of near-identical methods: one on the current service proxies
 * (_doorControlService, _pacsAxisService) and one on the legacy proxies. Door polling turns each
 * door's physical state and mode into pipe-delimited event strings inside one PollPoints
 * ISMessage, raised through EventAvailable. The user methods turn every ISUser credential into a
 * panel credential keyed by a token, the card number as text or else the raw card value, and push
 * them in fixed-size batches. Each token added or removed is mirrored in AxisManager, so the panel
 * and that singleton agree on which tokens exist. FullDownloadUsers reconciles against the panel's
 * full credential list, removing, adding and skipping as needed. Completion messages report a
 * result code and, where GetCredentialStats returns text, credential stats.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Diagnostics;
using System.Linq;
using IS2000Common.Enums;
using IS2000Common;
using IS2000Common.BaseClass;

namespace AxisInterface
{
    partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Polls every door in _doors through the current door control service and reports all
        /// results in a single PollPoints message; a door can add up to two entries, one for its
        /// physical state and one for its mode.
        /// </summary>
        private void GetDoorStatus()
        {
            try
            {
                // One message is shared by all doors, so the host receives a whole poll at once
                // rather than one event per door.
                var _EventMessage           = new ISMessage();
                _EventMessage.ControllerID  = _controllerID;
                _EventMessage.CommandType   = ISCommandType.PollPoints;
                _EventMessage.IPAddress     = Address;
                _EventMessage.PointType     = ISPoint.Doors;

                // Starts at -1 but is overwritten for every door before use, so with an empty
                // _doors array it is never read and an empty message is still raised.
                var _DoorID                 = -1;
                // Every entry of this poll carries the same timestamp: server local time in the
                // fixed "MMM dd, yyyy  HH:mm:ss" pattern (two spaces before the hour), or the
                // panel's local time from its POSIX zone string and DST flag when UseServerTime is
                // off.
                var _FormatTime             = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : IS2000Common.ISTimeZone.Instance.UtcToLocalPosix(_posixString, System.DateTime.UtcNow, DSTEnabled);

                for (int i = 0; i < _doors.Length; ++i)
                {
                    // A failing call for any door throws out of the loop into the catch, so the
                    // whole poll is dropped and no event is raised for the doors already read.
                    var _State = _doorControlService.GetDoorState(_doors[i].token);
                    // Converts the panel's door token into the numeric door ID the host uses in
                    // the event string.
                    _DoorID = TokenToID(_doors[i].token, TokenType.DoorToken);
                    // Only Open and Closed produce an entry; any other physical state adds nothing
                    // for this door. Each entry has the shape code|time|controller|DOOR|doorID|0,
                    // keyed by a fresh GUID so entries never collide in results.
                    if (_State.DoorPhysicalState == DoorControlService.DoorPhysicalState.Open)
                        _EventMessage.results.Add(Guid.NewGuid().ToString(), "IO012|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                    if (_State.DoorPhysicalState == DoorControlService.DoorPhysicalState.Closed)
                        _EventMessage.results.Add(Guid.NewGuid().ToString(), "IO011|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                    // Each listed door mode maps to one fixed event code; a mode not listed here
                    // adds no entry, so the door then reports only its physical state.
                    switch (_State.DoorMode)
                    {
                        case DoorControlService.DoorMode.Accessed:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO006|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlService.DoorMode.Blocked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "RI010|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlService.DoorMode.DoubleLocked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO009|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlService.DoorMode.Locked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO003|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlService.DoorMode.LockedDown:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO012|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlService.DoorMode.LockedOpen:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO013|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlService.DoorMode.Unlocked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO004|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                    }
                }
                // Raised once after all doors are read, and only if no door call threw.
                EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _EventMessage });
            }
            catch (Exception _Exception)
            {
                // Failures are logged and swallowed, so a failed poll leaves the caller with no
                // event and no exception.
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "GetDoorStatus()", _Exception);
            };
        }

        /// <summary>
        /// Same mapping as GetDoorStatus, but reads _doorsLegacy through the legacy door control
        /// proxy and its own enum types.
        /// </summary>
        private void GetDoorStatusLegacy()
        {
            try
            {
                var _EventMessage = new ISMessage();
                _EventMessage.ControllerID = _controllerID;
                _EventMessage.CommandType = ISCommandType.PollPoints;
                _EventMessage.IPAddress = Address;
                _EventMessage.PointType = ISPoint.Doors;

                var _DoorID = -1;
                // Unlike GetDoorStatus, this always stamps server local time and ignores
                // UseServerTime and the POSIX zone.
                var _FormatTime = DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss");

                // Each door is read and mapped in turn; one failing call aborts the whole legacy
                // poll the same way.
                for (int i = 0; i < _doorsLegacy.Length; ++i)
                {
                    var _State = _doorControlServiceLegacy.GetDoorState(_doorsLegacy[i].token);
                    _DoorID = TokenToID(_doorsLegacy[i].token, TokenType.DoorToken);
                    if (_State.DoorPhysicalState == DoorControlServiceLegacy.DoorPhysicalState.Open)
                        _EventMessage.results.Add(Guid.NewGuid().ToString(), "IO012|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                    if (_State.DoorPhysicalState == DoorControlServiceLegacy.DoorPhysicalState.Closed)
                        _EventMessage.results.Add(Guid.NewGuid().ToString(), "IO011|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                    switch (_State.DoorMode)
                    {
                        case DoorControlServiceLegacy.DoorMode.Accessed:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO006|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlServiceLegacy.DoorMode.Blocked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "RI010|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlServiceLegacy.DoorMode.DoubleLocked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO009|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlServiceLegacy.DoorMode.Locked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO003|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlServiceLegacy.DoorMode.LockedDown:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO012|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlServiceLegacy.DoorMode.LockedOpen:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO013|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                        case DoorControlServiceLegacy.DoorMode.Unlocked:
                            _EventMessage.results.Add(Guid.NewGuid().ToString(), "OO004|" + _FormatTime + "|" + _controllerID + "|DOOR|" + _DoorID + "|0");
                            break;
                    }
                }
                EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _EventMessage });
            }
            catch (Exception _Exception)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "GetDoorStatus()", _Exception);
            };
        }

        /// <summary>
        /// Builds one panel credential per ISUser credential, sends them to the current PACS
        /// service in batches of 50, then reports EditPersonnelAddFinished with credential stats.
        /// Credentials are added or overwritten by token; nothing is removed from the panel here.
        /// </summary>
        protected override void AddOrModifyUser(List<ISUser> users)
        {
            var _Request = new List<PACSAxisService.Credential>();
            var _IdData = new List<PACSAxisService.IdData>();
            var _Attribute = new List<PACSAxisService.Attribute>();
            var _AccessProfile = new List<PACSAxisService.CredentialAccessProfile>();

            var _Completed = new List<string>();
            PACSAxisService.Credential _AxisCredential = null;
            try
            {
                foreach (var user in users)
                {
                    // The working lists are shared across all users and credentials, so they are
                    // reset per user before the user's access levels are added.
                    _AccessProfile.Clear();
                    _IdData.Clear();
                    _Attribute.Clear();
                    // Every credential of a user gets the same profiles, one per access level;
                    // level 7, for example, becomes "Access_Level_7".
                    foreach (var accessLevel in user.AccessLevels)
                        _AccessProfile.Add(new PACSAxisService.CredentialAccessProfile { AccessProfile = "Access_Level_" + accessLevel });
                    foreach (var credential in user.Credentials)
                    {
                        // Cleared again per credential, because a user with several cards must not
                        // carry one card's ID data or attributes into the next. ToArray copies the
                        // current contents into a new array, so clearing later does not alter
                        // arrays already assigned.
                        _IdData.Clear();
                        _Attribute.Clear();
                        _AxisCredential = new PACSAxisService.Credential();
                        // Card activity travels only in Enabled; Status below is set to Enabled
                        // for every credential regardless of CardActive.
                        _AxisCredential.Enabled = credential.CardActive;
                        // DateTime.MinValue means no date here: the field and its Specified flag
                        // are then left unset, so the request carries no lower or upper validity
                        // bound.
                        if (credential.ActivationDate != DateTime.MinValue)
                        {
                            _AxisCredential.ValidFrom = credential.ActivationDate;
                            _AxisCredential.ValidFromSpecified = true;
                        }
                        if (credential.ExpirationDate != DateTime.MinValue)
                        {
                            _AxisCredential.ValidTo = credential.ExpirationDate;
                            _AxisCredential.ValidToSpecified = true;
                        }
                        // ID data entries are included only when they have a value: PIN when
                        // non-empty, CardNr when not 0, Card when the raw value is not an empty
                        // string.
                        if (!string.IsNullOrEmpty(credential.PIN))
                            _IdData.Add(new PACSAxisService.IdData { Name = "PIN", Value = credential.PIN });
                        if (credential.CardNumber != 0)
                            _IdData.Add(new PACSAxisService.IdData { Name = "CardNr", Value = credential.CardNumber.ToString() });
                        if (credential.CardRaw != string.Empty)
                            _IdData.Add(new PACSAxisService.IdData { Name = "Card", Value = credential.CardRaw });
                        // The facility code is sent only when it is non-zero and the controller is
                        // configured to use facility codes.
                        if ((credential.FacilityCode != 0) && UseFacilityCode)
                            _IdData.Add(new PACSAxisService.IdData { Name = "FacilityCode", Value = credential.FacilityCode.ToString() });
                        // ADA adds the ExtendedAccessTime attribute with no value set.
                        if (credential.ADA)
                            _Attribute.Add(new PACSAxisService.Attribute { Name = "ExtendedAccessTime" });
                        // On this service VIP also sets the AntiPassbackOverride attribute; the
                        // legacy method does not.
                        if (credential.VIP)
                            _Attribute.Add(new PACSAxisService.Attribute { Name = "AntiPassbackOverride", Value = "True" });
                        // The VIP entry is always present, "1" or "0", so a card losing VIP status
                        // is sent an explicit "0".
                        var _VipIdData = new PACSAxisService.IdData { Name = "VIP", Value = credential.VIP ? "1" : "0" };
                        _IdData.Add(_VipIdData);
                        _AxisCredential.IdData = _IdData.ToArray();
                        _AxisCredential.Attribute = _Attribute.ToArray();
                        // Token rule shared with RemoveUser and FullDownloadUsers: card number
                        // 12345 gives "12345"; a card number of 0 falls back to CardRaw. Two
                        // credentials giving the same token end up in one request.
                        _AxisCredential.token = credential.CardNumber != 0 ? credential.CardNumber.ToString() : credential.CardRaw;
                        _AxisCredential.Status = PACSAxisService.CredentialStatusEnum.Enabled;
                        // Each credential gets its own copy of the user's profile array built
                        // above.
                        _AxisCredential.CredentialAccessProfile = _AccessProfile.ToArray();
                        _Request.Add(_AxisCredential);
                        _Completed.Add(_AxisCredential.token);
                        // Records the token in AxisManager before anything is sent, so the record
                        // exists even if a later batch fails.
                        AxisManager.Instance.AddCredentialInfo(_AxisCredential.token, credential.CardNumber != 0 ? credential.CardNumber.ToString() : credential.CardRaw);
                    }
                }

                var _Responses = new List<string>();

                // _Chunk is the start index of the next batch and _MaxSize its length.
                var _Chunk          = 0;
                int _MaxSize        = 0;

                do
                {
                    // Batches of at most 50: with 120 credentials the calls cover 0–49, 50–99 and
                    // then 100 + 50 > 120 gives 20, covering 100–119, after which _Chunk is 120
                    // and the loop stops. With no credentials at all, the do-while still makes one
                    // call with an empty array.
                    _MaxSize = _Chunk + 50 > _Request.Count ? _Request.Count - _Chunk : 50;
                    // A failed batch throws to the catch, so later batches are not sent, though
                    // earlier ones already stay on the panel.
                    _Responses.AddRange(_pacsAxisService.SetCredential(_Request.GetRange(_Chunk, _MaxSize).ToArray()));
                    _Chunk += _MaxSize;
                } while (_Chunk < _Request.Count);
            }
            catch (Exception _Exception)
            {
                // After a failure the method still goes on to report finished with stats, so the
                // host sees the add as finished either way.
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "AddOrModifyUser()", _Exception);
            };
            // This completion message carries only the stats entry and no SE062/SE063 result code.
            var _Message1        = new ISMessage();
            _Message1.ControllerID      = _controllerID;
            _Message1.CommandType       = ISCommandType.EditPersonnelAddFinished;
            _Message1.IPAddress         = Address;
            _Message1.PointType         = ISPoint.Doors;

            // Ask for stats, see how many credentials are configured
            var _Stats = GetCredentialStats();
            // The finished event is raised only when stats text came back; with null or empty
            // stats the host gets no completion message.
            if (!string.IsNullOrEmpty(_Stats))
            {
                _Message1.results[Guid.NewGuid().ToString()] = _Stats;
                EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _Message1 });
            }
        }

        /// <summary>
        /// Legacy copy of AddOrModifyUser over the legacy PACS proxy, with the same token rule,
        /// 50-credential batches and finished report, but stats come from GetCredentialStatsLegacy.
        /// </summary>
        protected void AddOrModifyUserLegacy(List<ISUser> users)
        {
            var _Request = new List<PACSServiceLegacy.Credential>();
            var _IdData = new List<PACSServiceLegacy.IdData>();
            var _Attribute = new List<PACSServiceLegacy.Attribute>();
            var _AccessProfile = new List<PACSServiceLegacy.CredentialAccessProfile>();

            var _Completed = new List<string>();
            PACSServiceLegacy.Credential _AxisCredentialLegacy = null;
            try
            {
                foreach (var user in users)
                {
                    // Reset per user for the same reason as in AddOrModifyUser: the lists are
                    // reused for every user and credential.
                    _AccessProfile.Clear();
                    _IdData.Clear();
                    _Attribute.Clear();
                    foreach (var accessLevel in user.AccessLevels)
                        _AccessProfile.Add(new PACSServiceLegacy.CredentialAccessProfile { AccessProfile = "Access_Level_" + accessLevel });
                    foreach (var credential in user.Credentials)
                    {
                        _IdData.Clear();
                        _Attribute.Clear();
                        _AxisCredentialLegacy = new PACSServiceLegacy.Credential();
                        _AxisCredentialLegacy.Enabled = credential.CardActive;
                        // As above, DateTime.MinValue leaves the validity bound unset.
                        if (credential.ActivationDate != DateTime.MinValue)
                        {
                            _AxisCredentialLegacy.ValidFrom = credential.ActivationDate;
                            _AxisCredentialLegacy.ValidFromSpecified = true;
                        }
                        if (credential.ExpirationDate != DateTime.MinValue)
                        {
                            _AxisCredentialLegacy.ValidTo = credential.ExpirationDate;
                            _AxisCredentialLegacy.ValidToSpecified = true;
                        }
                        if (!string.IsNullOrEmpty(credential.PIN))
                            _IdData.Add(new PACSServiceLegacy.IdData { Name = "PIN", Value = credential.PIN });
                        if (credential.CardNumber != 0)
                            _IdData.Add(new PACSServiceLegacy.IdData { Name = "CardNr", Value = credential.CardNumber.ToString() });
                        if (credential.CardRaw != string.Empty)
                            _IdData.Add(new PACSServiceLegacy.IdData { Name = "Card", Value = credential.CardRaw });
                        if ((credential.FacilityCode != 0) && UseFacilityCode)
                            _IdData.Add(new PACSServiceLegacy.IdData { Name = "FacilityCode", Value = credential.FacilityCode.ToString() });
                        // ADA is the only attribute here; VIP is carried solely by the VIP ID data
                        // entry below.
                        if (credential.ADA)
                            _Attribute.Add(new PACSServiceLegacy.Attribute { Name = "ExtendedAccessTime" });
                        var _VipIdData = new PACSServiceLegacy.IdData { Name = "VIP", Value = credential.VIP ? "1" : "0" };
                        _IdData.Add(_VipIdData);
                        _AxisCredentialLegacy.IdData = _IdData.ToArray();
                        _AxisCredentialLegacy.Attribute = _Attribute.ToArray();
                        // Same token rule as the other methods: card number text, or CardRaw when
                        // the number is 0.
                        _AxisCredentialLegacy.token = credential.CardNumber != 0 ? credential.CardNumber.ToString() : credential.CardRaw;
                        _AxisCredentialLegacy.Status = PACSServiceLegacy.CredentialStatusEnum.Enabled;
                        _AxisCredentialLegacy.CredentialAccessProfile = _AccessProfile.ToArray();
                        _Request.Add(_AxisCredentialLegacy);
                        _Completed.Add(_AxisCredentialLegacy.token);
                        // Kept in AxisManager under the same token the panel receives.
                        AxisManager.Instance.AddCredentialInfo(_AxisCredentialLegacy.token, credential.CardNumber != 0 ? credential.CardNumber.ToString() : credential.CardRaw);
                    }
                }

                var _Responses = new List<string>();

                var _Chunk = 0;
                int _MaxSize = 0;
                do
                {
                    // Same 50-per-call batching as AddOrModifyUser, including one empty call when
                    // there is nothing to send.
                    _MaxSize = _Chunk + 50 > _Request.Count ? _Request.Count - _Chunk : 50;
                    _Responses.AddRange(_pacsServiceLegacy.SetCredential(_Request.GetRange(_Chunk, _MaxSize).ToArray()));
                    _Chunk += _MaxSize;
                } while (_Chunk < _Request.Count);
            }
            catch (Exception _Exception)
            {
                // Logged and swallowed; the stats report below still runs.
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "AddOrModifyUser()", _Exception);
            };

            var _Message        = new ISMessage();
            _Message.ControllerID      = _controllerID;
            _Message.CommandType       = ISCommandType.EditPersonnelAddFinished; 
            _Message.IPAddress         = Address;
            _Message.PointType         = ISPoint.Doors;

            // Ask for stats, see how many credentials are configured
            var _Stats = GetCredentialStatsLegacy();
            // As in AddOrModifyUser, no event is raised when the stats are null or empty.
            if (!string.IsNullOrEmpty(_Stats))
            {
                _Message.results[Guid.NewGuid().ToString()] = _Stats;
                EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _Message });
            }
        }

        /// <summary>
        /// Removes all of a user's credentials from the panel in one call, keyed by the same
        /// token used when adding, then reports SE062 as the result.
        /// </summary>
        protected override void RemoveUser(ISUser user)
        {
            try
            {
                var _RemoveUser = new List<string>();

                foreach (var credentials in user.Credentials)
                {
                    // The panel token removed here is the card number as text, or the raw card
                    // value when the number is 0, matching the token used when adding.
                    _RemoveUser.Add(credentials.CardNumber != 0 ? credentials.CardNumber.ToString() : credentials.CardRaw);
                    // The AxisManager entry is dropped before the panel call, so it is gone even
                    // if the removal below throws.
                    AxisManager.Instance.RemoveCredentialInfo(credentials.CardNumber != 0 ? credentials.CardNumber.ToString() : credentials.CardRaw);
                }

                // All of the user's tokens go in a single call, with no batching.
                _pacsAxisService.RemoveCredential(_RemoveUser.ToArray());

                var _Message        = new ISMessage();
                _Message.ControllerID      = _controllerID;
                _Message.CommandType       = ISCommandType.EditPersonnelRemoveFinished;
                _Message.IPAddress         = Address;
                _Message.PointType         = ISPoint.Doors;

                // Send final results of entire operation
                var _FormatTime = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, System.DateTime.UtcNow, DSTEnabled);
                // SE062 is raised only when the removal call returned; a failure goes to the catch
                // and no finished message is sent.
                _Message.results[Guid.NewGuid().ToString()] = "SE062|" + _FormatTime + "|" + _controllerID + "|CONTROLLER||0";
                EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _Message });
            }
            catch (Exception _Exception)
            {
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "RemoveUser()", _Exception);
            }
        }

        /// <summary>
        /// Legacy copy of RemoveUser over the legacy PACS proxy: builds the token list with the
        /// same rule, drops each token from AxisManager, removes them in one call and reports
        /// SE062.
        /// </summary>
        protected void RemoveUserLegacy(ISUser user)
        {
            try
            {
                var _RemoveUser = new List<string>();

                foreach (var credentials in user.Credentials)
                {
                    // Token rule must match the legacy add, or the panel would not find the
                    // credential.
                    _RemoveUser.Add(credentials.CardNumber != 0 ? credentials.CardNumber.ToString() : credentials.CardRaw);
                    AxisManager.Instance.RemoveCredentialInfo(credentials.CardNumber != 0 ? credentials.CardNumber.ToString() : credentials.CardRaw);
                }

                // One call for all of the user's credentials; an exception skips the SE062 report.
                _pacsServiceLegacy.RemoveCredential(_RemoveUser.ToArray());

                var _Message        = new ISMessage();
                _Message.ControllerID      = _controllerID;
                _Message.CommandType       = ISCommandType.EditPersonnelRemoveFinished;
                _Message.IPAddress         = Address;
                _Message.PointType         = ISPoint.Doors;

                // Send final results of entire operation
                var _FormatTime = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, System.DateTime.UtcNow, DSTEnabled);
                _Message.results[Guid.NewGuid().ToString()] = "SE062|" + _FormatTime + "|" + _controllerID + "|CONTROLLER||0";
                EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _Message });
            }
            catch (Exception _Exception)
            {
                // Logged and swallowed, so the caller gets neither an exception nor a finished
                // event.
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "RemoveUser()", _Exception);
            }
        }

        /// <summary>
        /// Makes the panel's credential list match users exactly in three timed phases: build the
        /// wanted set keyed by token, page through the panel removing tokens not in the set and
        /// dropping set entries that already match, then remove the extras in batches of 100 and
        /// send what remains in batches of 20. It always ends with SE062 on success or SE063 on any
        /// exception, plus stats when available.
        /// </summary>
        private void FullDownloadUsers(List<ISUser> users)
        {
            var _Success = true;

            var _Responses = new List<string>();
            var _AccessProfile = new List<PACSAxisService.CredentialAccessProfile>();

            var _CredentialSets = new Dictionary<string, PACSAxisService.Credential>();

            var _IdData = new List<PACSAxisService.IdData>();
            var _Attribute = new List<PACSAxisService.Attribute>();

            var _PanelUsers = new List<ulong>();

            var _RemovedCredentials = new List<string>();

            var _Stopwatch       = new Stopwatch();

            try
            {
                // The stopwatch is restarted at each phase, and each phase's duration is logged at
                // VERBOSE level.
                _Stopwatch.Restart();

                PACSAxisService.Credential _AxisCredential = null;

                foreach (var user in users)
                {
                    _Responses.Add(user.Token);
                    _AccessProfile.Clear();
                    _IdData.Clear();
                    _Attribute.Clear();
                    // Profiles are built once per user and copied into each of the user's
                    // credentials.
                    foreach (var accessLevel in user.AccessLevels)
                        _AccessProfile.Add(new PACSAxisService.CredentialAccessProfile { AccessProfile = "Access_Level_" + accessLevel });
                    foreach (var credential in user.Credentials)
                    {
                        _IdData.Clear();
                        _Attribute.Clear();
                        _PanelUsers.Add(credential.CardNumber);
                        _AxisCredential = new PACSAxisService.Credential();
                        _AxisCredential.Enabled = credential.CardActive;
                        if (credential.ActivationDate != DateTime.MinValue)
                        {
                            _AxisCredential.ValidFrom = credential.ActivationDate;
                            _AxisCredential.ValidFromSpecified = true;
                        }
                        if (credential.ExpirationDate != DateTime.MinValue)
                        {
                            _AxisCredential.ValidTo = credential.ExpirationDate;
                            _AxisCredential.ValidToSpecified = true;
                        }
                        if (!string.IsNullOrEmpty(credential.PIN))
                            _IdData.Add(new PACSAxisService.IdData { Name = "PIN", Value = credential.PIN });
                        if (credential.CardNumber != 0)
                            _IdData.Add(new PACSAxisService.IdData { Name = "CardNr", Value = credential.CardNumber.ToString() });
                        if (credential.CardRaw != string.Empty)
                            _IdData.Add(new PACSAxisService.IdData { Name = "Card", Value = credential.CardRaw });
                        if ((credential.FacilityCode != 0) && UseFacilityCode)
                            _IdData.Add(new PACSAxisService.IdData { Name = "FacilityCode", Value = credential.FacilityCode.ToString() });
                        if (credential.ADA)
                            _Attribute.Add(new PACSAxisService.Attribute { Name = "ExtendedAccessTime" });
                        if (credential.VIP)
                            _Attribute.Add(new PACSAxisService.Attribute { Name = "AntiPassbackOverride", Value = "True" });
                        var _VipIdData = new PACSAxisService.IdData { Name = "VIP", Value = credential.VIP ? "1" : "0" };
                        _IdData.Add(_VipIdData);
                        _AxisCredential.IdData = _IdData.ToArray();
                        _AxisCredential.Attribute = _Attribute.ToArray();
                        _AxisCredential.token = credential.CardNumber != 0 ? credential.CardNumber.ToString() : credential.CardRaw;
                        _AxisCredential.Status = PACSAxisService.CredentialStatusEnum.Enabled;
                        _AxisCredential.CredentialAccessProfile = _AccessProfile.ToArray();
                        // Dictionary.Add throws on a token already present, so two credentials
                        // giving the same token abort the whole download into the catch and the
                        // result becomes SE063.
                        _CredentialSets.Add(_AxisCredential.token, _AxisCredential);
                        // The AxisManager entry is written for every wanted credential, including
                        // ones that will later turn out to be already on the panel.
                        AxisManager.Instance.AddCredentialInfo(_AxisCredential.token, credential.CardNumber != 0 ? credential.CardNumber.ToString() : credential.CardRaw);
                    }
                }

                _Stopwatch.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - {1} - FullDownloadUsers() Generated {2} Credentials : {3}ms", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _CredentialSets.Count, _Stopwatch.ElapsedMilliseconds));

                _Stopwatch.Restart();

                // A null continuation token asks the panel for the first page.
                var _CredentialToken    = (string)null;
                var _Retrieved          = 0;

                // Pages of up to 200 panel credentials; the returned token points to the next
                // page, and a null or empty token means the list is finished.
                do
                {
                    PACSAxisService.Credential[] _Credentials = null;
                    // The out array can come back null, which the check below treats as an empty
                    // page while paging continues.
                    var _Token = _pacsAxisService.GetCredentialList(200, _CredentialToken, out _Credentials);
                    _CredentialToken = _Token;

                    if (_Credentials != null)
                    {
                        // Loop all credentials off panel
                        foreach (var credential in _Credentials)
                        {
                            // Counts every panel credential seen, for the VERBOSE log only.
                            ++_Retrieved;
                            // Credential not in current list, remove it
                            if (!_CredentialSets.ContainsKey(credential.token))
                            {
                                // Panel credentials whose token is not wanted are collected for
                                // removal and dropped from AxisManager at once, even though the
                                // panel removal happens later.
                                _RemovedCredentials.Add(credential.token);
                                AxisManager.Instance.RemoveCredentialInfo(credential.token);
                            }
                            // Compare this credential to our credential list, remove any matching creds
                            else if (CredEquals(_CredentialSets[credential.token], credential))
                                _CredentialSets.Remove(credential.token);
                        }
                    }

                } while (!string.IsNullOrEmpty(_CredentialToken));

                _Stopwatch.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - {1}  - FullDownloadUsers() Retrieved {2}  Credentials : {3}ms", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _Retrieved, _Stopwatch.ElapsedMilliseconds));


                _Stopwatch.Restart();

                // Clear token
                _CredentialToken = null;

                // Remove all credentials from panel that are not in our system
                if (_RemovedCredentials.Count > 0)
                {
                    var _Chunk          = 0;
                    var _MaxSize        = 0;
                    do
                    {
                        // Removal batches of up to 100: 250 extra tokens give calls of 100, 100
                        // and 50. The outer Count check keeps an empty list from making any call.
                        _MaxSize = _Chunk + 100 > _RemovedCredentials.Count ?
                                        _RemovedCredentials.Count - _Chunk : 100;

                        // A failing batch throws to the catch, which skips the add phase and
                        // reports SE063.
                        _pacsAxisService.RemoveCredential(_RemovedCredentials.GetRange(_Chunk, _MaxSize).ToArray());

                        _Chunk += _MaxSize;
                    } while (_Chunk < _RemovedCredentials.Count);
                }

                _Stopwatch.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - {1} - FullDownloadUsers() Removed {2} credentials from panel : {3}ms", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _RemovedCredentials.Count, _Stopwatch.ElapsedMilliseconds));


                _Stopwatch.Restart();

                // After removing credentials, add any new ones
                var _NewCredentials = _CredentialSets.Values.ToList();
                // After the compare pass, the dictionary holds only wanted credentials that were
                // missing on the panel or differed from it.
                var _NewResponses = new List<string>();
                var _Chunk2 = 0;
                var _MaxSize2 = 0;
                // Skipped when nothing is left, so no empty SetCredential call is made.
                if (_NewCredentials.Count > 0)
                {
                    var _Stopwatch2 = new Stopwatch();
                    do
                    {
                        _Stopwatch2.Restart();
                        // Add batches of up to 20: 45 credentials give calls of 20, 20 and 5, each
                        // timed and logged on its own.
                        _MaxSize2 = _Chunk2 + 20 > _NewCredentials.Count ?
                            _NewCredentials.Count - _Chunk2 : 20;

                        // Each batch's responses are collected; their total count is what the log
                        // below reports as downloaded.
                        _NewResponses.AddRange(_pacsAxisService.SetCredential(_NewCredentials.GetRange(_Chunk2, _MaxSize2).ToArray()));

                        _Chunk2 += _MaxSize2;
                        _Stopwatch2.Stop();
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - {1} - FullDownloadUsers() Downloaded chunk of {2} credentials : {3}ms", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _MaxSize2, _Stopwatch2.ElapsedMilliseconds));

                    } while (_Chunk2 < _NewCredentials.Count);
                }
                _Stopwatch.Stop();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - {1} - FullDownloadUsers() Downloaded {2} credentials : {3}ms", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, _NewResponses.Count, _Stopwatch.ElapsedMilliseconds));

                _Stopwatch.Restart();
            }
            catch (Exception _Exception)
            {
                // Any failure in any phase turns the final report into SE063.
                _Success = false;
                Logger.Instance.LogException(ISLoggingLevel.Normal, "Controller " + Address, "AddOrModifyUser()", _Exception);
            }
            finally
            {
                // Runs on success and failure alike, so AxisManager is always told the personnel
                // download has ended.
                AxisManager.Instance.CompletedPersonnelDownload();
            }

            var _Message                    = new ISMessage();
            _Message.ControllerID           = _controllerID;
            _Message.CommandType            = ISCommandType.EditPersonnelAddFinished;
            _Message.IPAddress              = Address;
            _Message.PointType              = ISPoint.Doors;

            // Send final results of entire operation
            var _FormatTime                 = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, System.DateTime.UtcNow, DSTEnabled);
            // Exactly one result code is sent: SE062 when every phase completed, SE063 otherwise.
            if (_Success)
                _Message.results[Guid.NewGuid().ToString()] = "SE062|" + _FormatTime + "|" + _controllerID + "|CONTROLLER||0";
            else
                _Message.results[Guid.NewGuid().ToString()] = "SE063|" + _FormatTime + "|" + _controllerID + "|CONTROLLER||0";

            // Ask for stats, see how many credentials are configured
            var _Stats = GetCredentialStats();
            // Stats are added only when non-empty, but unlike AddOrModifyUser the message is
            // raised regardless.
            if (!string.IsNullOrEmpty(_Stats)) _Message.results[Guid.NewGuid().ToString()] = _Stats;


            // Raised in every case, after the try/finally, so the host always receives the outcome
            // of a full download.
            EventAvailable(this, new IS2000Common.ISMessageArgs() { message = _Message });
        }
    }
}
