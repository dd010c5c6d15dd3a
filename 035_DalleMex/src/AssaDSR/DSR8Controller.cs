/*
 * Keeps one DSR controller in step with the host over SOAP, through two access control clients and
 * one management client built in the constructor. Host users, schedules, holidays, authorizations
 * and door modes go down: each method reads the DSR's current objects first, then adds, modifies
 * or removes only what differs. Lock logs and access point status come back up as DsrLogEntry
 * records and raised events. GetDoorStatus fills the shared DSRLocks map, log polling reads it,
 * and raw cards are decoded against CardLookupCache, which the heartbeat refreshes. Objects refer
 * to each other by ids built with GetAssaAbloyID from host numbers, so these id formats must stay
 * in step.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel.Channels;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using System.Threading;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using DalleMex.Interface;
using DalleMex.AssaAbloyAccessControlInterface8;
using DalleMex.AssaAbloyManagementInterface8;
using Newtonsoft.Json;

namespace DalleMex.AssaDSR
{
    using static AssaDSRDriver;

    internal class DSR8Controller : BaseDSRController
    {
        /// <summary>
        /// Card credentials, with PIN codes left out, that MatchCardLookupDatabase checks decoded
        /// raw cards against. PopulateCredCache replaces the whole bag on each heartbeat.
        /// AddOrModifyUsers adds to it in between.
        /// </summary>
        ConcurrentBag<AssaAbloyAccessControlInterface8.Credential> CardLookupCache { get; set; } = new ConcurrentBag<AssaAbloyAccessControlInterface8.Credential>();

        /// <summary>
        /// Client for the access control service, used for users, schedules, holidays,
        /// authorizations, modes, logs and lock commands. Its send and receive timeouts are twice
        /// MAX_SERVICE_TIME_MINUTES.
        /// </summary>
        AccessControlInterfaceClient AccessControlClient;
        /// <summary>
        /// Second client on the same access control endpoint. Its timeouts are a third of
        /// MAX_SERVICE_TIME_MINUTES.
        /// </summary>
        AccessControlInterfaceClient RealtimeControlClient;
        /// <summary>
        /// Client for the management service, which handles callback registration, status probes
        /// and access point listing, confirmation and removal.
        /// </summary>
        ManagementInterfaceClient ManagementClient;

        /// <summary>
        /// Stores the connection settings first, because the endpoint URLs below are built from
        /// Address, Port and SSL. It then builds one binding element list and three clients on it.
        /// The only transport element is HTTPS when ssl is true and HTTP otherwise. The URL scheme
        /// chosen below follows the same flag, so the transport and the scheme always agree.
        /// </summary>
        public DSR8Controller(
            int driverId,
            uint controllerID,
            string ipAddress,
            int port,
            int callbackPort,
            bool ssl,
            string callbackUrl
            )
        {
            ControllerID = controllerID;
            CallbackPort = callbackPort;
            Address = ipAddress;
            Port = port;
            SSL = ssl;
            DriverID = driverId;

            var bel = new BindingElementCollection();
            var httpBinding = new HttpTransportBindingElement();
            var httpsBinding = new HttpsTransportBindingElement();
            var textMessage = new TextMessageEncodingBindingElement();

            // The text encoder is added before the transport element, so it sits above the
            // transport in the binding stack.
            bel.Add(textMessage);

            if (SSL)
            {
                bel.Add(httpsBinding);
            }
            else
            {
                bel.Add(httpBinding);
            }

            // Messages are SOAP 1.2 with WS-Addressing 1.0 in UTF-8. The reader quotas are raised
            // to int.MaxValue so that large user and log lists are not cut off.
            textMessage.MaxReadPoolSize = 64;
            textMessage.MaxWritePoolSize = 16;
            textMessage.MessageVersion = MessageVersion.Soap12WSAddressing10;
            textMessage.WriteEncoding = Encoding.UTF8;
            textMessage.MaxReadPoolSize = int.MaxValue;
            textMessage.ReaderQuotas.MaxArrayLength = int.MaxValue;
            textMessage.ReaderQuotas.MaxBytesPerRead = int.MaxValue;
            textMessage.ReaderQuotas.MaxNameTableCharCount = int.MaxValue;
            textMessage.ReaderQuotas.MaxStringContentLength = int.MaxValue;
            textMessage.ReaderQuotas.MaxDepth = int.MaxValue;

            //http section
            httpBinding.ManualAddressing = false;
            // Plain HTTP transport, used only when SSL is off: buffered transfer, keep-alive on,
            // anonymous authentication and no cookies.
            httpBinding.AllowCookies = false;
            httpBinding.BypassProxyOnLocal = false;
            httpBinding.DecompressionEnabled = true;
            httpBinding.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard;
            httpBinding.KeepAliveEnabled = true;
            httpBinding.MaxBufferSize = int.MaxValue;
            httpBinding.MaxBufferPoolSize = 2147483647;
            httpBinding.MaxReceivedMessageSize = 2147483647;
            httpBinding.Realm = "";
            httpBinding.TransferMode = System.ServiceModel.TransferMode.Buffered;
            httpBinding.UnsafeConnectionNtlmAuthentication = false;
            httpBinding.UseDefaultWebProxy = true;
            httpBinding.AuthenticationScheme = AuthenticationSchemes.Anonymous;

            //https section
            httpsBinding.ManualAddressing = false;
            // HTTPS transport, used only when SSL is on. It takes the same settings as the HTTP
            // one and does not ask for a client certificate.
            httpsBinding.MaxBufferPoolSize = 2147483647;
            httpsBinding.MaxReceivedMessageSize = 2147483647;
            httpsBinding.AllowCookies = false;
            httpsBinding.BypassProxyOnLocal = false;
            httpsBinding.DecompressionEnabled = true;
            httpsBinding.HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard;
            httpsBinding.KeepAliveEnabled = true;
            httpsBinding.MaxBufferSize = int.MaxValue;
            httpsBinding.Realm = "";
            httpsBinding.TransferMode = System.ServiceModel.TransferMode.Buffered;
            httpsBinding.UnsafeConnectionNtlmAuthentication = false;
            httpsBinding.UseDefaultWebProxy = true;
            httpsBinding.AuthenticationScheme = AuthenticationSchemes.Anonymous;
            httpsBinding.RequireClientCertificate = false;

            // ACCESS CONTROL INTERFACE
            string acEndpointConfigurationUrl;
            if(!SSL)
            {
                acEndpointConfigurationUrl = "http://" + Address + ":" + Port.ToString() + DSR_SERVICE_ACCESSCONTROL;
            }
            else
            {
                acEndpointConfigurationUrl = "https://" + Address + ":" + Port.ToString() + DSR_SERVICE_ACCESSCONTROL;
            }

            // Sets the BindIPEndPoint delegate on the service point for this URI, so
            // BindIPEndpointCallback picks the local endpoint for outgoing connections to it.
            var v = ServicePointManager.FindServicePoint(new Uri(acEndpointConfigurationUrl));
            v.BindIPEndPointDelegate = new BindIPEndPoint(BindIPEndpointCallback);

            System.ServiceModel.EndpointAddress eaEndpointConfigurationUrl = new System.ServiceModel.EndpointAddress(acEndpointConfigurationUrl);

            //standard interface
            CustomBinding acBinding = new CustomBinding(bel);
            // Timeouts are whole minutes taken from MAX_SERVICE_TIME_MINUTES. With a value of 9,
            // the access control client gets 18 minutes. Because of integer division the second
            // client gets 3 minutes, and any value below 3 gives it a zero timeout. The management
            // client gets 9 minutes.
            acBinding.ReceiveTimeout = new System.TimeSpan(0, MAX_SERVICE_TIME_MINUTES * 2, 0);
            acBinding.SendTimeout = new System.TimeSpan(0, MAX_SERVICE_TIME_MINUTES * 2, 0);
            acBinding.Name = "AssaAbloyAccessControlInterface";
            AccessControlClient = new AccessControlInterfaceClient(acBinding, eaEndpointConfigurationUrl);

            //realtime interface
            CustomBinding rtBinding = new CustomBinding(bel);
            rtBinding.ReceiveTimeout = new System.TimeSpan(0, MAX_SERVICE_TIME_MINUTES / 3, 0);
            rtBinding.SendTimeout = new System.TimeSpan(0, MAX_SERVICE_TIME_MINUTES / 3, 0);
            rtBinding.Name = "RealtimeAssaAbloyAccessControlInterface";
            RealtimeControlClient = new AccessControlInterfaceClient(rtBinding, eaEndpointConfigurationUrl);

            // MANAGEMENT INTERFACE
            string mgEndpointConfigurationUrl;
            if(!SSL)
            {
                mgEndpointConfigurationUrl = "http://" + Address + ":" + Port.ToString() + DSR_SERVICE_MANAGEMENT;
            }
            else
            {
                mgEndpointConfigurationUrl = "https://" + Address + ":" + Port.ToString() + DSR_SERVICE_MANAGEMENT;
            }

            // The management URL goes to the same host and port on a different service path, so it
            // also needs its own service point delegate.
            v = ServicePointManager.FindServicePoint(new Uri(mgEndpointConfigurationUrl));
            v.BindIPEndPointDelegate = new BindIPEndPoint(BindIPEndpointCallback);

            eaEndpointConfigurationUrl = new System.ServiceModel.EndpointAddress(mgEndpointConfigurationUrl);

            //standard interface
            CustomBinding mgBinding = new CustomBinding(bel);
            mgBinding.ReceiveTimeout = new System.TimeSpan(0, MAX_SERVICE_TIME_MINUTES, 0);
            mgBinding.SendTimeout = new System.TimeSpan(0, MAX_SERVICE_TIME_MINUTES, 0);
            mgBinding.Name = "AssaAbloyManagementInterface";
            ManagementClient = new ManagementInterfaceClient(mgBinding, eaEndpointConfigurationUrl);
            // Adds the names of the five ALARM_EVENTS codes, as strings, to ALARM_EVENTS_STR. This
            // runs again on every construction.
            ALARM_EVENTS_STR.AddRange(new string[] { "DOOR_OPEN", "DOOR_CLOSE", "DOOR_FORCED", "DOOR_HELD", "MODE_SECURED" });
        }
        /// <summary>
        /// Alarm-family log codes that AlarmEventNeedsProcessing accepts. All other ALARM entries
        /// are dropped by ProcessLogEntry.
        /// </summary>
        private static readonly List<LogCode> ALARM_EVENTS = new List<LogCode>
        {
            LogCode.DOOR_OPEN,
            LogCode.DOOR_CLOSE,
            LogCode.DOOR_FORCED,
            LogCode.DOOR_HELD,
            LogCode.MODE_SECURED
        };

        /// <summary>
        /// Removes every access point mode on the DSR. One failed removal ends the loop, so the
        /// modes after it stay in place, and the error is only logged.
        /// </summary>
        protected override void ClearDoorSchedule()
        {
            try
            {
                var apModeIds = AccessControlClient.getAccessPointModeIds();

                foreach (var apModeId in apModeIds)
                {
                    AccessControlClient.removeAccessPointMode(apModeId, GenerateRequestID());
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Only the "Panic" SetCommand is handled. It reads DoorID as a string and Panic as a bool
        /// from the parameters. Any other command is ignored. A missing key or a wrong type throws,
        /// and the exception is logged.
        /// </summary>
        protected override void ProcessSetDataCommand(UCommand cmd)
        {
            try
            {
                var setCommand = (string)cmd.Parameters["SetCommand"];
                var deviceAddr = string.Empty;
                switch (setCommand)
                {
                    case "Panic":
                        deviceAddr = (string)cmd.Parameters["DoorID"];
                        var panicMode = (bool)cmd.Parameters["Panic"];
                        SetPanicMode(deviceAddr, panicMode);
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        internal override void RegisterCallback()
        {
            try
            {
                var host = Dns.GetHostEntry(Dns.GetHostName());
                var ipAddress = host.AddressList.FirstOrDefault(ip => ip.AddressFamily == AddressFamily.InterNetwork);
                var callback = string.IsNullOrEmpty(CallbackUrl) ? ipAddress.ToString() : CallbackUrl;

                var callbackUri = string.Format("http://{0}:{1}", callback, CallbackPort);

                ManagementClient.registerCallback(callbackUri);

                Logger.Info(string.Format("Controller {0} - Registered callback to : {1}", ControllerID, callbackUri));
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Builds the same URL as RegisterCallback and unregisters it. Every failure is swallowed,
        /// so this can be called when no callback was registered.
        /// </summary>
        internal override void UnregisterCallback()
        {
            try
            {
                var host = Dns.GetHostEntry(Dns.GetHostName());
                var ipAddress = host.AddressList.FirstOrDefault(ip => ip.AddressFamily == AddressFamily.InterNetwork);
                var callback = string.IsNullOrEmpty(CallbackUrl) ? ipAddress.ToString() : CallbackUrl;

                ManagementClient.unRegisterCallback("http://" + callback + ":" + CallbackPort.ToString());
            }
            catch
            {
            }
        }

        /// <summary>
        /// Heartbeat. It refreshes the card cache and probes the DSR with getStatus. It raises
        /// "SE100" on each success and counts misses on failure. HeartbeatRequested stays set for
        /// the length of the probe, and the finally block resets it even when the probe fails.
        /// </summary>
        internal override void GetSystemTime()
        {
            try
            {
                // PopulateCredCache catches and logs its own errors, so a failed cache refresh
                // does not count as a missed heartbeat.
                PopulateCredCache();

                HeartbeatRequested.Set();

                ManagementClient.getStatus();

                // Only the first success after being offline announces the controller and then
                // pulls the door list and door events. Later beats skip this.
                if (!Connected)
                {
                    ControllerOnlineMessage();
                    Connected = true;

                    GetDoorList();
                    GetDoorEvents();
                }

                MissedHeartbeats = 0;

                //Send connection status
                UEventArgs connEvent = new UEventArgs();
                connEvent.ControllerID = ControllerID;
                connEvent.EventCode = "SE100";
                connEvent.Source = EventSource.Host;
                connEvent.EventTime = DateTime.Now;
                this.RaiseEvent(connEvent);
            }
            catch (Exception ex)
            {
                // Connected drops only when the count reaches MAX_MISSED_HEARTBEATS exactly. With
                // a limit of 3, the third miss sends the offline message once, and the fourth and
                // later misses send nothing more until a success resets the count.
                MissedHeartbeats++;

                if (MissedHeartbeats == MAX_MISSED_HEARTBEATS)
                {
                    Connected = false;
                    ControllerOfflineMessage();
                }

                Logger.Error(ex);
            }
            finally
            {
                HeartbeatRequested.Reset();
            }
        }

        /// <summary>
        /// Asks the DSR to reload provisioning data for one access point. SyncDoor makes the same
        /// call and differs only in its log text.
        /// </summary>
        protected override void ReloadDoorInfo(string doorId)
        {
            try
            {
                Logger.Info(string.Format("ReloadDoorInfo() Controller : {0}; - Attempting to resync door : {1}", ControllerID, doorId));

                AccessControlClient.reloadAccessPointProvisioningData(doorId, GenerateRequestID());
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Removes the access point through the management client. A failure is logged and no event
        /// is raised.
        /// </summary>
        protected override void RemoveDoor(string doorId)
        {
            try
            {
                ManagementClient.removeAccessPoint(doorId);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Syncs host personnel to DSR users. It loads every DSR user and authorization, then for
        /// each credential adds or modifies one user, removes a different user that holds the same
        /// card, and moves the user into or out of authorizations. On a full download, DSR users
        /// that no personnel produced are then deleted. The event raised at the end depends on the
        /// outcome, as worked out below.
        /// </summary>
        protected override void AddOrModifyUsers(List<Personnel> user, bool isFullDownload)
        {
            // A full download starts with "SE062"; otherwise with no code, so nothing is raised
            // unless a failure sets one.
            var eventCode = isFullDownload ? "SE062" : string.Empty;
            var driverMsg = string.Empty;

            try
            {
                // userList is a fixed snapshot of the DSR's user ids. userListClone starts as the
                // same ids, and each id is struck off once handled. Whatever is left at the end is
                // what a full download deletes.
                var userList = new List<string>();
                var userListClone = new List<string>();
                var userIdsCache = new List<User>();
                var authIdsCache = new List<AssaAbloyAccessControlInterface8.Authorization>();
                var ids = AccessControlClient.getUserIds() ?? new string[0];
                var authIds = AccessControlClient.getAuthorizationIds();
                userList.AddRange(ids);
                userListClone.AddRange(ids);

                // Fetches users in batches of TAKE ids. With 250 ids and TAKE 100, the passes ask
                // for segments (0,100), (100,100) and (200,50). When the count is an exact
                // multiple of TAKE, the last pass asks for an empty segment.
                for (int i = 0; i < (ids.Length / TAKE) + 1; i++)
                {
                    var idsToFind = new ArraySegment<string>(ids, i * TAKE, (ids.Length - (i * TAKE)) > TAKE ? TAKE : ids.Length - (i * TAKE)).ToArray();
                    var users = AccessControlClient.findUsers(idsToFind);
                    userIdsCache.AddRange(users);
                }

                // Same batching for authorizations, so each authorization's current userId list is
                // known before any membership changes are made.
                for (int i = 0; i < ((authIds.Length / TAKE) + 1); i++)
                {
                    var aclsToFind = new ArraySegment<string>(authIds, i * TAKE, (authIds.Length - (i * TAKE)) > TAKE ? TAKE : authIds.Length - ((i * TAKE)))
                        .ToArray();
                    var auths = AccessControlClient.findAuthorizations(aclsToFind);
                    authIdsCache.AddRange(auths);
                }

                foreach (var tUserObj in user)
                {
                    // Each credential becomes its own DSR user. A person with two cards therefore
                    // gives two users, each with its own id and authorization memberships.
                    foreach (var cred in tUserObj.Credentials)
                    {
                        var addUser = false;
                        var tUser = new User();
                        var tCreds = new List<Credential>();
                        var tempFlags = new List<UserFlag>();
                        var vip = false;
                        var extended = false;

                        var newCred = new Credential();
                        CredentialFormat tempFormat = CredentialFormat.UNKNOWN;

                        // CardType must match a CredentialFormat name. Otherwise the format falls
                        // back to the enum's zero value.
                        newCred.format = Enum.TryParse(cred.CardType, out tempFormat) ? tempFormat : 0;
                        newCred.ordinal = tCreds.Count;

                        // PROX_RAW cards are sent as an uppercase hex string with no facility
                        // code. Card number 255 becomes "FF". All other formats send the number as
                        // an integer together with the facility code.
                        if (newCred.format != CredentialFormat.PROX_RAW)
                        {
                            newCred.value = new CredentialValue { intValue = cred.CardNumber, intValueSpecified = true };
                            newCred.facilityCode = (int)cred.FacilityCode;
                        }
                        else
                        {
                            newCred.value = new CredentialValue { stringValue = cred.CardNumber.ToString("X"), intValueSpecified = false };
                        }

                        tCreds.Add(newCred);

                        //populate card lookup
                        if (!CardLookupCache.Contains(newCred))
                        {
                            // Lets raw card reads be decoded against this credential before the
                            // next heartbeat rebuilds the cache.
                            CardLookupCache.Add(newCred);
                        }

                        //people with no pin set show as ""
                        if (!string.IsNullOrEmpty(cred.PIN) && !cred.PIN.Equals("\"\""))
                        {
                            // tCreds holds only the card at this point, so a PIN, when set, is
                            // always added as the second credential with ordinal 1.
                            var newPin = new Credential();
                            if (!tCreds.Exists(a => a.format == CredentialFormat.PIN_CODE))
                            {
                                newPin = new Credential();
                                newPin.format = CredentialFormat.PIN_CODE;
                                newPin.ordinal = tCreds.Count;
                                newPin.value = new CredentialValue { stringValue = cred.PIN, intValueSpecified = false };

                                tCreds.Add(newPin);
                            }
                        }

                        // ADA sets the EXTENDED flag, and a disabled person gets SUSPENDED. VIP
                        // adds no flag; it only decides which authorizations the user should join
                        // below.
                        if (cred.ADA)
                        {
                            extended = true;
                        }

                        if (cred.VIP)
                        {
                            vip = true;
                        }

                        if (extended)
                        {
                            tempFlags.Add(UserFlag.EXTENDED);
                        }

                        if (!tUserObj.UserEnabled)
                        {
                            tempFlags.Add(UserFlag.SUSPENDED);
                        }

                        // The user id comes from the credential id and the card number as 12 hex
                        // digits. Card 255 gives "0000000000FF". RemoveUser(List<Personnel>)
                        // builds the same id, so users created here can be found there.
                        tUser.id = GetAssaCredentialID(cred.ID, cred.CardNumber.ToString("X12"));
                        tUser.userFlags = tempFlags.ToArray();
                        tUser.credentials = tCreds.ToArray();

                        // Looks for another DSR user that already holds this card, matching
                        // integer value, string value and facility code. If its id differs and it
                        // is still unhandled, it is removed with cascading so that the card moves
                        // to the new id.
                        var cardToFind = tUser.credentials.First(z => z.format != CredentialFormat.PIN_CODE);
                        var existingUser = userIdsCache.FirstOrDefault(z => z.credentials.Any(x => x.value.intValue == cardToFind.value.intValue 
                        && cardToFind.value.stringValue == x.value.stringValue && cardToFind.facilityCode == x.facilityCode));
                        if (existingUser != null && existingUser.id != tUser.id)
                        {
                            if (userListClone.Contains(existingUser.id))
                            {
                                try
                                {
                                    AccessControlClient.removeUserCascading(existingUser.id, GenerateRequestID());
                                    userListClone.Remove(existingUser.id);
                                }
                                catch (Exception ex)
                                {
                                    Logger.Warn(ex);
                                }
                            }
                        }

                        //UPDATE EXISTING USER
                        if (userList.Any(z => z.ToLower() == tUser.id) && !IsUserIdentical(tUser, userIdsCache.First(ua => ua.id.ToLower() == tUser.id)))
                        {
                            //User exists and differs, modify
                            AccessControlClient.modifyUser(tUser, GenerateRequestID());
                        }
                        //ADD NEW USER
                        else if (!userList.Any(z => z.ToLower() == tUser.id) && tUser.credentials.Length > 0)
                        {
                            // A failed add is reported as a duplicate credential. Personnel in
                            // this batch sharing the card number and facility code are listed in
                            // the log, and "SE063" is raised at the end, on partial downloads too.
                            // addUser is then set, so authorization sync is skipped for this user.
                            try
                            {
                                AccessControlClient.addUser(tUser, GenerateRequestID());
                            }
                            catch (Exception ex)
                            {
                                Logger.Warn(ex);
                                var msg1 = string.Join(",", user.Where(z => z.Credentials.Any(a => a.CardNumber == cred.CardNumber && a.FacilityCode == cred.FacilityCode)).Select(p => p.ID.ToString()));
                                eventCode = "SE063";
                                Logger.Warn(string.Format("Duplicate Credential Found. Multiple personnel with Card # : [{0}]; Facility Code : [{1}]; Personnel Ids with these credentials matches : [{2}]", cred.CardNumber, cred.FacilityCode, msg1));

                                driverMsg = "Duplicate Credentials Found in different personnel";
                                addUser = true;
                            }
                        }
                        // Marks the id as handled so that the full-download sweep below does not
                        // delete it.
                        userListClone.Remove(tUser.id);

                        if (!addUser)
                        {
                            // personnelAcls are id prefixes, and an authorization counts as one of
                            // the person's levels when its id starts with one of them. The user is
                            // removed from any authorization it is in but should not be, and added
                            // to any it should be in but is missing from. The checks use the
                            // userId lists loaded at the start.
                            var personnelAcls = GenerateUserAcls(tUserObj, vip);

                            foreach (var auth in authIdsCache)
                            {
                                if (!personnelAcls.Any(acl => auth.id.StartsWith(acl)) && auth.userId != null && auth.userId.Contains(tUser.id))
                                {
                                    AccessControlClient.removeUsersFromAuthorization(new string[] { tUser.id }, auth.id, GenerateRequestID());
                                }

                                if (personnelAcls.Any(acl => auth.id.StartsWith(acl)))
                                {
                                    if (auth.userId == null || !(auth.userId.Contains(tUser.id)))
                                    {
                                        AccessControlClient.addUsersToAuthorization(new string[] { tUser.id }, auth.id, GenerateRequestID());
                                    }
                                }
                            }
                        }
                    }
                }
                // Only a full download deletes leftover users: ids that were on the DSR at the
                // start and were neither handled here nor removed as conflicts. Each failure is
                // logged and the loop goes on.
                if (isFullDownload)
                {
                    foreach (var userId in userListClone)
                    {
                        try
                        {
                            AccessControlClient.removeUserCascading(userId, GenerateRequestID());
                        }
                        catch (Exception ex)
                        {
                            Logger.Warn(ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An unhandled error gives "SE063" on a full download and no event otherwise. This
                // overrides "SE062" and any earlier code.
                eventCode = isFullDownload ? "SE063" : string.Empty;
                Logger.Error(ex);
            }

            if (!string.IsNullOrEmpty(eventCode))
            {
                RaiseSingleEvent(ControllerID, 0, 0, EventSource.Host, eventCode, driverMsg);
            }
        }

        /// <summary>
        /// Removes users whose id is built from the card number alone as AssaAbloyIDType.User. That
        /// is not the credential-id form used by AddOrModifyUsers. The check against the DSR's ids
        /// is case sensitive. The first failed removal stops the rest.
        /// </summary>
        protected override void RemoveUser(List<AccessCredential> creds)
        {
            try
            {
                var userList = AccessControlClient.getUserIds();

                foreach (var cred in creds)
                {
                    var userToRemove = GetAssaAbloyID(cred.CardNumber.ToString("X12"), AssaAbloyIDType.User);
                    if (userList.Contains(userToRemove))
                    {
                        AccessControlClient.removeUserCascading(userToRemove, GenerateRequestID());
                    }
                    else
                    {
                        Logger.Info("Skipping remove for UserID : " + userToRemove + " - Does not exist.");
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Removes one user per credential, with ids built like those in AddOrModifyUsers. Ids
        /// missing from the DSR are logged and skipped. An exception ends the loop.
        /// </summary>
        protected override void RemoveUser(List<Personnel> personnel)
        {
            try
            {
                var userList = AccessControlClient.getUserIds();

                foreach (var p in personnel)
                {
                    foreach (var cred in p.Credentials)
                    {
                        var userToRemove = GetAssaCredentialID(cred.ID, cred.CardNumber.ToString("X12"));
                        if (userList.Contains(userToRemove))
                        {
                            AccessControlClient.removeUserCascading(userToRemove, GenerateRequestID());
                        }
                        else
                        {
                            Logger.Info("Skipping remove for UserID : " + userToRemove + " - Does not exist.");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Syncs host time schedules to DSR schedules and their day periods. Each schedule is
        /// emptied before its periods are rewritten, then linked to the new period list. At the
        /// end, schedules left out of the input are emptied and unused periods removed. It raises
        /// "SE064" on success or "SE065" on failure, with the schedule and interval in progress
        /// written to the error log.
        /// </summary>
        protected override void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules)
        {
            var eventCode = "SE064";
            var errorBreadcrumbScheduleId = -1;
            var errorBreadcrumbIntervalId = -1;
            try
            {
                var scheduleIds = AccessControlClient.getScheduleIds();

                var dayPeriodIds = AccessControlClient.getDayPeriodIds();

                var tempSchedules = AccessControlClient.findSchedules(scheduleIds);

                var dayPeriods = AccessControlClient.findDayPeriods(dayPeriodIds);

                var tempHolidayGroups = AccessControlClient.getDayExceptionGroupIds();

                // cachedPeriods and cachedScheduleIds start as everything on the DSR. Ids are
                // removed as they are handled, and the leftovers are cleaned up after the loop.
                var cachedSchedules = new List<Schedule>(tempSchedules);
                var cachedPeriods = new List<string>(dayPeriodIds);
                var cachedScheduleIds = new List<string>(scheduleIds);

                foreach (var ts in timeSchedules)
                {
                    errorBreadcrumbScheduleId = -1;
                    errorBreadcrumbIntervalId = -1;

                    // ScheduleID 26 gives the schedule key "00000000001a" and the holiday group
                    // key "001a-000000000000". AddOrModifySubtractiveSchedules builds the same
                    // group key, so both methods share one day exception group per schedule.
                    var tId = GetAssaAbloyID(ts.ScheduleID.ToString("x12"), AssaAbloyIDType.Schedule);
                    errorBreadcrumbScheduleId = ts.ScheduleID;
                    var tHolidayGroupId = GetAssaAbloyID((ts.ScheduleID.ToString("x4") + "-" + 0.ToString("x12")), AssaAbloyIDType.HolidayGroup);

                    var tDayIds = new List<string>();
                    var tDayPeriods = new List<DayPeriod>();
                    var tSchedule = cachedSchedules.FirstOrDefault(x => x.id == tId);

                    foreach (var ti in ts.Intervals)
                    {
                        if (ti.IsValidAssaInterval())
                        {
                            // Changes the caller's interval object. Interval 1 becomes 0, and
                            // passing the same objects in again would shift them once more.
                            ti.IntervalID -= 1;
                            errorBreadcrumbIntervalId = ti.IntervalID;
                            // A null return means StopTime is 0 or no weekday is set. Such an
                            // interval gets no day period, so an existing period with that id is
                            // removed at the end.
                            var dPeriod = GenerateDayPeriod(ti, ts.ScheduleID);
                            if (dPeriod != null)
                            {
                                tDayIds.Add(dPeriod.id);
                                if (cachedPeriods.Contains(dPeriod.id))
                                {
                                    cachedPeriods.Remove(dPeriod.id);
                                    var currentDp = dayPeriods.FirstOrDefault(x => x.id == dPeriod.id);

                                    //If the schedule hasn't changed then we won't resend it to the DSR
                                    if (currentDp == null || (currentDp != null && !CheckDayPeriodIsEqual(currentDp, dPeriod)))
                                        tDayPeriods.Add(dPeriod);
                                    // An existing period is kept off the removal list and resent
                                    // only when CheckDayPeriodIsEqual finds a difference. A new
                                    // period always falls through to be added.
                                    continue;
                                }
                                tDayPeriods.Add(dPeriod);
                            }
                        }
                    }

                    // A new schedule is created only when it has periods to hold. It gets its
                    // holiday group, created here if missing, so that holiday exceptions apply to
                    // it. It starts with no periods, and the link is made after the periods exist.
                    if (tSchedule == null && tDayPeriods.Count > 0)
                    {
                        if (!tempHolidayGroups.Contains(tHolidayGroupId))
                        {
                            DayExceptionGroup addHolidayGroup = new DayExceptionGroup();
                            addHolidayGroup.id = tHolidayGroupId;
                            addHolidayGroup.dayExceptionIds = new string[0];
                            AccessControlClient.addDayExceptionGroup(addHolidayGroup, GenerateRequestID());
                        }

                        tSchedule = new Schedule();
                        tSchedule.dayPeriodIds = new string[0];
                        tSchedule.id = tId;
                        tSchedule.dayExceptionGroupIds = new string[] { tHolidayGroupId };
                        AccessControlClient.addSchedule(tSchedule, GenerateRequestID());
                    }
                    else if (tSchedule != null)
                    {
                        cachedScheduleIds.Remove(tSchedule.id);
                        // An existing schedule is cleared when periods change, when it has none,
                        // or when its period count differs. The periods are then rewritten while
                        // no schedule refers to them.
                        if (tDayPeriods.Count > 0 || tSchedule.dayPeriodIds == null || tDayIds.Count != tSchedule.dayPeriodIds.Length)
                        {
                            tSchedule.dayPeriodIds = new string[0];
                            AccessControlClient.modifySchedule(tSchedule, GenerateRequestID());
                        }
                    }

                    foreach (var dpToChange in tDayPeriods)
                    {
                        // Whether to modify or add is decided from the DSR's period list loaded at
                        // the start, not from cachedPeriods, which has already had this id
                        // removed.
                        if (dayPeriods.Any(x => x.id == dpToChange.id))
                        {
                            AccessControlClient.modifyDayPeriod(dpToChange, GenerateRequestID());
                        }
                        else
                        {
                            AccessControlClient.addDayPeriod(dpToChange, GenerateRequestID());
                        }
                    }


                    // dayPeriodIds was just emptied above, or the schedule was just created, so
                    // any non-empty tDayIds relinks the schedule to its full period list.
                    if (tSchedule != null && (tDayPeriods.Count > 0 || tDayIds.Count != tSchedule.dayPeriodIds.Length))
                    {
                        tSchedule.dayPeriodIds = tDayIds.ToArray();
                        AccessControlClient.modifySchedule(tSchedule, GenerateRequestID());
                    }
                }

                // Schedules not in the input are emptied, not removed, which keeps anything that
                // refers to them valid. ALWAYS_TIME_SCHEDULE is never touched.
                foreach (var scheduleIdToRemove in cachedScheduleIds)
                {
                    if (scheduleIdToRemove != ALWAYS_TIME_SCHEDULE)
                    {
                        var schedule = tempSchedules.First(x => x.id == scheduleIdToRemove);
                        schedule.dayPeriodIds = new string[0];
                        AccessControlClient.modifySchedule(schedule, GenerateRequestID());
                    }
                }

                // Runs after the schedules have been emptied or relinked, so the periods removed
                // here are no longer referenced by any schedule handled above.
                foreach (var dpId in cachedPeriods)
                {
                    AccessControlClient.removeDayPeriod(dpId, GenerateRequestID());
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex, string.Format("ScheduleId : {0}; IntervalId : {1}", errorBreadcrumbScheduleId, errorBreadcrumbIntervalId));
                eventCode = "SE065";
            }

            RaiseSingleEvent(ControllerID, 0, 0, EventSource.Host, eventCode, string.Empty);
        }

        /// <summary>
        /// Syncs host holidays to DSR day exceptions, grouped per schedule in that schedule's day
        /// exception group. Exceptions and groups left out of the input are emptied or removed at
        /// the end. It raises "SE066" on success or "SE067" on failure.
        /// </summary>
        protected override void AddOrModifySubtractiveSchedules(List<SubtractiveSchedule> subtractiveSchedules)
        {
            var eventCode = "SE066";
            try
            {
                var holidayGroupIds = AccessControlClient.getDayExceptionGroupIds();

                var holidayIds = AccessControlClient.getDayExceptionIds();

                var tempHolidayGroups = AccessControlClient.findDayExceptionGroups(holidayGroupIds);

                var cachedHolidays = new List<DayException>();
                var cachedHolidayIds = new List<string>();
                var cachedHolidayGroupIds = new List<string>();

                // The DSR can return null or an empty id list. Both leave the caches empty, so
                // every holiday counts as new.
                if (holidayIds != null && holidayIds.Length != 0)
                {
                    cachedHolidays.AddRange(AccessControlClient.findDayExceptions(holidayIds));
                    cachedHolidayIds.AddRange(holidayIds);
                }

                if (holidayGroupIds != null && holidayGroupIds.Length != 0)
                {
                    cachedHolidayGroupIds.AddRange(holidayGroupIds);
                }

                foreach (var ss in subtractiveSchedules)
                {
                    var tempHolidayGroupId = GetAssaAbloyID(ss.ScheduleID.ToString("x4") + "-" + 0.ToString("x12"), AssaAbloyIDType.HolidayGroup);

                    var tempHolidayGroup = tempHolidayGroups.FirstOrDefault(x => x.id == tempHolidayGroupId);

                    //Because we didn't create a time schedule containing this day exception group
                    //we need to make sure that we create it since removing holidays at the DSR level
                    //will cause people to be valid 
                    var newHolidayGroup = false;

                    // The group may not exist when AddOrModifyTimeschedule never created a
                    // schedule for this id, so it is made here, empty.
                    if (tempHolidayGroup == null)
                    {
                        tempHolidayGroup = new DayExceptionGroup();
                        tempHolidayGroup.id = tempHolidayGroupId;
                        tempHolidayGroup.dayExceptionIds = new string[0];
                        AccessControlClient.addDayExceptionGroup(tempHolidayGroup, GenerateRequestID());
                    }

                    var tempHolidays = new List<DayException>();
                    var tempHolidayIds = new List<string>();

                    foreach (var h in ss.Holidays)
                    {
                        // The loop runs to NumberOfDays inclusive, so NumberOfDays 2 gives three
                        // day exceptions: StartDate, StartDate+1 and StartDate+2.
                        for (int x = 0; x <= h.NumberOfDays; x++)
                        {
                            // ScheduleID 26, day offset 1 and holiday 3 give "001A-000100000003".
                            // The day offset keeps the days of one holiday apart, and the schedule
                            // keeps the same holiday apart across schedules.
                            var dayExceptionId = GetAssaAbloyID(string.Format("{0:X4}-{1:X4}0000{2:X4}",
                                ss.ScheduleID,
                                x,
                                h.HolildayID), AssaAbloyIDType.Holiday);

                            LocalDate tempLocalDate = new LocalDate();

                            var tempDate = h.StartDate.AddDays(x);
                            tempLocalDate.year = tempDate.Year;
                            tempLocalDate.month = tempDate.Month;
                            tempLocalDate.dayOfMonth = tempDate.Day;

                            var tempTimePeriods = new List<TimePeriod>();

                            foreach (var timeInterval in h.Intervals)
                            {
                                // Times are HHMM integers. StartTime 830 gives 8:30, StopTime 1745
                                // gives 17:45.
                                TimePeriod tempTimePeriod = new TimePeriod
                                {
                                    start = new LocalTime { hour = timeInterval.StartTime / 100, minute = timeInterval.StartTime % 100 },
                                    end = new LocalTime { hour = timeInterval.StopTime / 100, minute = timeInterval.StopTime % 100 }
                                };

                                tempTimePeriods.Add(tempTimePeriod);
                            }

                            var tHoliday = new DayException
                            {
                                id = dayExceptionId,
                                localDate = tempLocalDate,
                                timePeriods = tempTimePeriods.ToArray()
                            };

                            tempHolidays.Add(tHoliday);
                            tempHolidayIds.Add(dayExceptionId);

                            //Cross it off if we're dealing with it
                            cachedHolidayIds.Remove(dayExceptionId);
                        }
                    }

                    // A new or changed exception sets newHolidayGroup, which makes the whole group
                    // list be rewritten below.
                    foreach (var tHoliday in tempHolidays)
                    {
                        var cachedHoliday = cachedHolidays.FirstOrDefault(x => x.id == tHoliday.id);
                        if (cachedHoliday == null)
                        {
                            newHolidayGroup = true;
                            AccessControlClient.addDayException(tHoliday, GenerateRequestID());
                            continue;
                        }
                        else if (!CheckHolidaysEqual(tHoliday, cachedHoliday))
                        {
                            newHolidayGroup = true;
                            AccessControlClient.modifyDayException(tHoliday, GenerateRequestID());
                        }
                    }

                    //If the existing group doesn't have the same amount of exceptions
                    //We may be dealing with only new holidays, by-passing the set
                    if (newHolidayGroup || (tempHolidayGroup.dayExceptionIds != null && tempHolidays.Count != tempHolidayGroup.dayExceptionIds.Length))
                    {
                        // Replaces the group's ids with exactly this schedule's exceptions,
                        // dropping any that are no longer in the input. A group whose
                        // dayExceptionIds is null is rewritten only when an exception changed.
                        tempHolidayGroup.dayExceptionIds = tempHolidayIds.ToArray();
                        AccessControlClient.modifyDayExceptionGroup(tempHolidayGroup, GenerateRequestID());
                    }

                    //Cross this off cause we're dealing with it
                    cachedHolidayGroupIds.Remove(tempHolidayGroup.id);
                }

                foreach (var groupId in cachedHolidayGroupIds)
                {
                    //Clear out the holiday group
                    var dmyGroup = tempHolidayGroups.FirstOrDefault(x => x.id == groupId);
                    // Groups of schedules missing from the input are emptied rather than removed,
                    // because schedules may still point to them.
                    if (dmyGroup.dayExceptionIds != null && dmyGroup.dayExceptionIds.Length != 0)
                    {
                        dmyGroup.dayExceptionIds = new string[0];
                        AccessControlClient.modifyDayExceptionGroup(dmyGroup, GenerateRequestID());
                    }
                }

                // Runs after the groups are rewritten, so the exceptions removed here are no
                // longer listed in any group updated above.
                foreach (var hId in cachedHolidayIds)
                {
                    AccessControlClient.removeDayException(hId, GenerateRequestID());
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                eventCode = "SE067";
            }
            RaiseSingleEvent(ControllerID, 0, 0, EventSource.Host, eventCode, string.Empty);
        }

        /// <summary>
        /// Builds two authorizations for each access level and schedule pair, a normal one and a
        /// VIP one, and gives both the same door list. Any authorization on the DSR that this run
        /// does not produce is removed. Levels with no TimeAndDoors entries produce none, so theirs
        /// are removed too. It raises "SE068" on success or "SE069" on failure.
        /// </summary>
        protected override void AccessLevels(List<AccessLevel> acl)
        {
            var eventCode = "SE068";
            try
            {
                var acls = acl.Where(x => x.TimeAndDoors.Count > 0);

                var aclIds = new List<string>(AccessControlClient.getAuthorizationIds());
                foreach (var a in acls)
                {
                    // TimeAndDoors pairs a schedule id (Key) with a door id (Value). Each distinct
                    // schedule becomes its own authorization pair, holding the distinct doors
                    // listed for it.
                    foreach (var scheduleId in a.TimeAndDoors.GroupBy(tnd => tnd.Key).Select(g => g.First().Key).ToList())
                    {
                        var tempDoorIds = a.TimeAndDoors.Where(z => z.Key == scheduleId).Select(f => f.Value).Distinct().ToList();
                        // Level 5 with schedule 26 gives the key "0005-00000000001a". The
                        // double-tap flag picks the ID type, so a level's double-tap and plain
                        // authorizations are kept apart.
                        var tAuthorizationId = !a.IsDoubleTap ? GetAssaAbloyID(a.AccessLevelID.ToString("x4") + "-" + scheduleId.ToString("x12"), AssaAbloyIDType.AuthorityLevel)
                            : GetAssaAbloyID(a.AccessLevelID.ToString("x4") + "-" + scheduleId.ToString("x12"), AssaAbloyIDType.DoubleTapLevel);
                        var tVipAuthorizationId = !a.IsDoubleTap ? GetAssaAbloyID(a.AccessLevelID.ToString("x4") + "-" + scheduleId.ToString("x12"), AssaAbloyIDType.VipAuthorityLevel)
                            : GetAssaAbloyID(a.AccessLevelID.ToString("x4") + "-" + scheduleId.ToString("x12"), AssaAbloyIDType.DoubleTapVipAuthorityLevel);

                        AssaAbloyAccessControlInterface8.Authorization auth = null;
                        AssaAbloyAccessControlInterface8.Authorization vipAuth = null;

                        var existingAuths = AccessControlClient.findAuthorizations(new string[] { tAuthorizationId, tVipAuthorizationId });
                        auth = existingAuths.FirstOrDefault(x => x.id == tAuthorizationId);
                        vipAuth = existingAuths.FirstOrDefault(x => x.id == tVipAuthorizationId);

                        // New normal authorizations are tied to the schedule id that
                        // AddOrModifyTimeschedule builds. Double-tap levels get UAPM. Others get a
                        // one-element array holding the enum's default value.
                        if (auth == null)
                        {
                            auth = new AssaAbloyAccessControlInterface8.Authorization();
                            auth.id = tAuthorizationId;
                            auth.scheduleId = GetAssaAbloyID(scheduleId.ToString("x12"), AssaAbloyIDType.Schedule);
                            auth.authorizationType = a.IsDoubleTap ? new AuthorizationType[] { AuthorizationType.UAPM } : new AuthorizationType[1];
                            auth.useCountSpecified = false;

                            AccessControlClient.addAuthorization(auth, GenerateRequestID());

                        }
                        // Sets the type on an existing authorization in memory too. It reaches the
                        // DSR only if the door list changes below.
                        auth.authorizationType = a.IsDoubleTap ? new AuthorizationType[] { AuthorizationType.UAPM } : new AuthorizationType[1];

                        // The VIP authorization shares the schedule and grants
                        // ACCESS_OVERRIDE_DEADBOLT.
                        if (vipAuth == null)
                        {
                            vipAuth = new AssaAbloyAccessControlInterface8.Authorization();
                            vipAuth.id = tVipAuthorizationId;
                            vipAuth.scheduleId = GetAssaAbloyID(scheduleId.ToString("x12"), AssaAbloyIDType.Schedule);
                            vipAuth.authorizationType = new AuthorizationType[] { AuthorizationType.ACCESS_OVERRIDE_DEADBOLT };
                            vipAuth.useCountSpecified = false;

                            AccessControlClient.addAuthorization(vipAuth, GenerateRequestID());
                        }

                        var tDoorIds = new List<string>();
                        foreach (var tDoorId in tempDoorIds)
                        {
                            // Host door ids are subcontroller addresses, given alone (116 rows) or as the
                            // third part of a device address (fullacl). Doors with no known lock,
                            // or with an empty LockId, are left out of the authorization.
                            var door = DSRLocks.Values.FirstOrDefault(x => x.SubcontrollerAddress == uint.Parse(tDoorId.Contains(".") ? tDoorId.Split('.')[2] : tDoorId));
                            if (door != null && !string.IsNullOrEmpty(door.LockId))
                            {
                                tDoorIds.Add(door.LockId);
                            }
                        }

                        // Both authorizations are written only when the normal one's doors differ
                        // in count or content. The VIP door list follows and is not compared on
                        // its own.
                        if ((auth.accessPointId == null || auth.accessPointId.Length != tDoorIds.Count ||
                            (tDoorIds.Except(auth.accessPointId).Count() != 0 || auth.accessPointId.Except(tDoorIds).Count() != 0)))
                        {
                            auth.accessPointId = tDoorIds.ToArray();
                            vipAuth.accessPointId = tDoorIds.ToArray();

                            AccessControlClient.modifyAuthorization(auth, GenerateRequestID());
                            AccessControlClient.modifyAuthorization(vipAuth, GenerateRequestID());
                        }

                        // Strikes both ids off the removal list, including ones created in this
                        // run that were never in it.
                        aclIds.Remove(tAuthorizationId);
                        aclIds.Remove(tVipAuthorizationId);
                    }
                }

                foreach (var i in aclIds)
                {
                    AccessControlClient.removeAuthorization(i, GenerateRequestID());
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                eventCode = "SE069";
            }
            RaiseSingleEvent(ControllerID, 0, 0, EventSource.Host, eventCode, string.Empty);
        }

        /// <summary>
        /// Has no effect on this controller.
        /// </summary>
        protected override void InputMasking(Input input, bool masking)
        {
        }

        /// <summary>
        /// Has no effect on this controller.
        /// </summary>
        protected override void MaskDoorContact(int doorID, DoorMaskType maskType)
        {
        }
        /// <summary>
        /// Has no effect on this controller.
        /// </summary>
        internal override void ParseRealtimeEvent(XElement node, string doorID)
        {
        }
        /// <summary>
        /// Reads the access point id from the update's "id" attribute and refreshes that door. If
        /// the attribute is missing, reading Value on null throws.
        /// </summary>
        internal override void ParseRealtimeUpdate(XElement pointStatus)
        {
            var addr = pointStatus.Attribute("id").Value;
            GetDoorStatus(addr);
        }

        /// <summary>
        /// Refreshes every door's schedule (clears the doors of each access point mode and restores them)
        /// </summary>
        protected override void RefreshDoorSchedule()
        {
            // Writes each mode twice, first with no doors and then with its doors restored, so the
            // DSR reprocesses every door in every mode. A failure stops the remaining modes, and a
            // mode that failed between the two writes keeps no doors.
            try
            {
                var apModeIds = AccessControlClient.getAccessPointModeIds();

                var apModes = AccessControlClient.findAccessPointModes(apModeIds);

                foreach (var a in apModes)
                {
                    var doors = a.accessPointIds;
                    a.accessPointIds = new string[0];
                    AccessControlClient.modifyAccessPointMode(a, GenerateRequestID());
                    a.accessPointIds = doors;
                    AccessControlClient.modifyAccessPointMode(a, GenerateRequestID());
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Maps each host door group to one UNLOCK access point mode keyed by GroupID and tied to
        /// the schedule keyed by TimeScheduleId. The mode is removed when the schedule is 0 or the
        /// group has no doors. When no mode exists and the schedule is 0, nothing is done. Errors
        /// are logged and no event is raised.
        /// </summary>
        protected override void UpdateDoorSchedule(List<DsrDoorSchedule> scheduleMap)
        {
            try
            {
                AccessPointMode tempMode = null;

                var cachedAps = new List<string>();

                var existingAps = new List<AccessPointMode>();

                // A null id list leaves cachedAps empty, and findAccessPointModes is then asked
                // for an empty array.
                var existingId = AccessControlClient.getAccessPointModeIds();
                if (existingId != null)
                {
                    cachedAps.AddRange(existingId);
                }

                var currentAps = AccessControlClient.findAccessPointModes(cachedAps.ToArray());

                if (currentAps != null)
                {
                    existingAps.AddRange(currentAps);
                }

                foreach (var sched in scheduleMap)
                {
                    var tempScheduleId = GetAssaAbloyID(sched.TimeScheduleId.ToString("x12"), AssaAbloyIDType.Schedule);
                    var tempApModeId = GetAssaAbloyID(sched.GroupID.ToString("x12"), AssaAbloyIDType.AccessPointMode);

                    var doorsInSched = new List<string>();
                    foreach (var door in sched.DoorsInSchedule)
                    {
                        doorsInSched.Add(door);
                    }

                    if (existingAps != null)
                    {
                        // existingAps is never null, so tempMode is looked up again for every
                        // entry and does not carry over from the previous group.
                        tempMode = existingAps.FirstOrDefault(x => x.id == tempApModeId);
                    }

                    //Remove if schedule is none or door group has no doors in it
                    if (tempMode != null && ((sched.TimeScheduleId == 0) || (sched.DoorsInSchedule.Count == 0)))
                    {
                        AccessControlClient.removeAccessPointMode(tempMode.id, GenerateRequestID());
                    }
                    //Add if one doesn't exist
                    else if (sched.TimeScheduleId != 0 && sched.DoorsInSchedule.Count != 0)
                    {
                        if (tempMode == null)
                        {
                            tempMode = new AccessPointMode();
                            tempMode.id = tempApModeId;
                            tempMode.scheduleId = tempScheduleId;
                            tempMode.accessPointModeType = AccessPointModeType.UNLOCK;
                            tempMode.accessPointIds = doorsInSched.ToArray();

                            AccessControlClient.addAccessPointMode(tempMode, GenerateRequestID());
                        }
                        else
                        {
                            // An existing mode is always rewritten in full, with UNLOCK type, the
                            // current schedule and the current door list, even when nothing
                            // changed.
                            tempMode.scheduleId = tempScheduleId;
                            tempMode.accessPointModeType = AccessPointModeType.UNLOCK;
                            tempMode.accessPointIds = doorsInSched.ToArray();

                            AccessControlClient.modifyAccessPointMode(tempMode, GenerateRequestID());
                        }
                    }

                    //Remove from cache, it's been handled
                    cachedAps.Remove(tempApModeId);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Same request as ReloadDoorInfo. It is logged only after the call succeeds, with
        /// "confirm" in the text.
        /// </summary>
        protected override void SyncDoor(string doorID)
        {
            try
            {
                AccessControlClient.reloadAccessPointProvisioningData(doorID, GenerateRequestID());
                Logger.Info(string.Format("Controller {0};  - Attempting to confirm door : {1}", ControllerID, doorID));
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Marks the access point as confirmed on the DSR and logs only after the call succeeds.
        /// </summary>
        protected override void ConfirmDoor(string doorID)
        {
            try
            {
                ManagementClient.confirmAccessPoint(doorID, true);
                Logger.Info(string.Format("Controller {0};  - Attempting to confirm door : {1}", ControllerID, doorID));
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Sends the DSR command "SETCONFIGPARAM" to one door with a one-item configuration
        /// payload: true sends "1" and false sends "0".
        /// </summary>
        protected override void SetPanicMode(string doorID, bool panic)
        {
            try
            {
                var panicCommand = new DeviceSpecificCommandType();
                panicCommand.commandName = "SETCONFIGPARAM";

                //Config param 83 == Panic mode bool. 
                /*
                    <Configuration row="0">
                      <configitem>
                        <paramname>83</paramname>
                        <paramvalue paramtype="BOOL">1</paramvalue>
                      </configitem>
                    </Configuration>
                */

                XElement configParams = new XElement("Configuration");
                XElement configItem = new XElement("configitem");
                XElement configParamName = new XElement("paramname", "83");
                XElement configParamValue = new XElement("paramvalue", panic ? "1" : "0");
                configParamValue.Add(new XAttribute("paramtype", "BOOL"));

                configItem.Add(configParamName);
                configItem.Add(configParamValue);

                configParams.Add(configItem);

                // Converts the XElement tree into an XmlDocument, because commandPayload is given
                // the document's root XmlElement.
                var doc = new XmlDocument();
                doc.Load(configParams.CreateReader());

                panicCommand.commandPayload = doc.DocumentElement;

                AccessControlClient.deviceSpecificCommand(doorID, panicCommand);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Gets the current status of every lock
        /// </summary>
        protected override void GetDoorList()
        {
            // GetDoorStatus lists all access points again for every id, so a DSR with N locks
            // makes N+1 list calls.
            try
            {
                var apIds = ManagementClient.listAllAccessPoints();

                foreach (var apId in apIds)
                {
                    GetDoorStatus(apId.id);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Rebuilds CardLookupCache from every DSR user's non-PIN credentials, in the same
        /// TAKE-sized batches as AddOrModifyUsers. The new bag is filled aside and swapped in with
        /// one assignment, so readers see either the old cache or the complete new one. On failure
        /// the old cache stays.
        /// </summary>
        protected override void PopulateCredCache()
        {
            try
            {
                var tempCache = new ConcurrentBag<AssaAbloyAccessControlInterface8.Credential>();

                var ids = AccessControlClient.getUserIds() ?? new string[0];

                for (int i = 0; i < (ids.Length / TAKE) + 1; i++)
                {
                    var idsToFind = new ArraySegment<string>(ids, i * TAKE, (ids.Length - (i * TAKE)) > TAKE ? TAKE : ids.Length - (i * TAKE)).ToArray();
                    var users = AccessControlClient.findUsers(idsToFind);
                    foreach (var u in users)
                    {
                        if (u.credentials != null && u.credentials.Length != 0)
                        {
                            foreach (var c in u.credentials)
                            {
                                if (c.format != AssaAbloyAccessControlInterface8.CredentialFormat.PIN_CODE)
                                    tempCache.Add(c);
                            }
                        }
                    }
                }

                CardLookupCache = tempCache;
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }
        /// <summary>
        /// Retrieves a single lock's status from the DSR and raises the door status and online events
        /// </summary>
        protected override void GetDoorStatus(string doorID)
        {
            // "SE099" carries the door status, and the ControllerID and IPAddress set here are
            // copied into both events below.
            UEventArgs singleDoorEvent = new UEventArgs();
            int ver = 0;
            singleDoorEvent.ControllerID = ControllerID;
            singleDoorEvent.IPAddress = Address;
            singleDoorEvent.EventCode = "SE099";

            var deviceType = string.Empty;
            var shortTemp = string.Empty;

            try
            {
                DSRLockInfo lockInfo = null;
                accessPointStatus status = null;

                // An empty id, or an id the DSR no longer lists, returns quietly with no events.
                if (!string.IsNullOrEmpty(doorID))
                {
                    if (ManagementClient.listAllAccessPoints().Any(x => x.id == doorID))
                    {
                        status = ManagementClient.getAccessPointStatus(doorID);
                    }

                    if (status != null)
                    {
                        // A lock seen for the first time is stored with only its LockId and serial
                        // number, so it has no subcontroller address and its events carry no
                        // SubControllerID.
                        if (!DSRLocks.ContainsKey(doorID))
                        {
                            lockInfo = new DSRLockInfo();
                            lockInfo.LockId = doorID;
                            lockInfo.SerialNumber = status.accessPoint.serialNumber;

                            DSRLocks.TryAdd(doorID, lockInfo);
                        }
                        else if (DSRLocks.TryGetValue(doorID, out lockInfo))
                        {
                            if (lockInfo.SubcontrollerAddress.HasValue)
                            {
                                singleDoorEvent.SubControllerID = lockInfo.SubcontrollerAddress.Value;
                            }
                        }

                        foreach (var attrVal in status.accessPoint.accessPointAttributes)
                        {
                            Logger.Trace(string.Format("LockID : [{0}] - Key : {1}; Value : {2}", lockInfo.LockId, attrVal.name, attrVal.Value));
                        }

                        // Access point type "SxPx_Batteries" is reported as WIFI and every other
                        // type as POE. IsWifi then changes how log polling treats the lock's
                        // clock.
                        deviceType = status.accessPoint.accessPointType.id == "SxPx_Batteries" ? "WIFI" : "POE";
                        shortTemp = status.accessPoint.accessPointAttributes.Any(t => t.name == AccessPointAttribute.DESCRIPTION) ?
                            status.accessPoint.accessPointAttributes.First(t => t.name == AccessPointAttribute.DESCRIPTION).Value : string.Empty;

                        //Remove any apostrophes from the description
                        shortTemp = shortTemp.Replace("'", "");

                        // Attributes the lock does not report fall back to empty strings, except
                        // the firmware version, which falls back to "0".
                        var x = status.accessPoint.accessPointAttributes.Any(t => t.name == AccessPointAttribute.FIRMWARE_VERSION) ?
                            status.accessPoint.accessPointAttributes.First(t => t.name == AccessPointAttribute.FIRMWARE_VERSION).Value : "0";
                        var x1 = status.accessPoint.accessPointAttributes.Any(t => t.name == AccessPointAttribute.BATTERY_LEVEL) ?
                            status.accessPoint.accessPointAttributes.First(t => t.name == AccessPointAttribute.BATTERY_LEVEL).Value : string.Empty;
                        var x3 = status.accessPoint.accessPointAttributes.Any(t => t.name == AccessPointAttribute.LOCK_STATE) ?
                            status.accessPoint.accessPointAttributes.First(t => t.name == AccessPointAttribute.LOCK_STATE).Value : string.Empty;
                        var x4 = status.accessPoint.accessPointAttributes.Any(t => t.name == AccessPointAttribute.DOOR_STATE) ?
                            status.accessPoint.accessPointAttributes.First(t => t.name == AccessPointAttribute.DOOR_STATE).Value : string.Empty;
                        var z = status.accessPoint.confirmed.ToString().ToLower();

                        lockInfo.IsWifi = deviceType.Equals("WIFI");
                        lockInfo.IsConfirmed = bool.Parse(z);
                        // Keeps only the trailing digits of the firmware string: "1.2.34" gives
                        // 34, and a string with no trailing digits gives 0.
                        lockInfo.FirmwareVersion = int.TryParse(Regex.Match(x, @"\d+$").ToString(), out ver) ? ver : 0;

                        //Process a door status event
                        singleDoorEvent.DeviceUnid = status.accessPoint.id;
                        singleDoorEvent.ExtraData.Add("Description", shortTemp);
                        singleDoorEvent.ExtraData.Add("SerialNumber", status.accessPoint.serialNumber);
                        singleDoorEvent.ExtraData.Add("OnlineStatus", status.accessPoint.online.ToString().ToLower());
                        singleDoorEvent.ExtraData.Add("SyncStatus", status.accessPoint.syncStatus.ToString().ToLower());
                        singleDoorEvent.ExtraData.Add("ConfirmedStatus", z);
                        singleDoorEvent.ExtraData.Add("LockType", deviceType.ToLower());
                        singleDoorEvent.ExtraData.Add("BatteryLevel", x1);
                        singleDoorEvent.ExtraData.Add("FirmwareVersion", x);
                        singleDoorEvent.ExtraData.Add("DoorState", x4.ToLower());
                        singleDoorEvent.ExtraData.Add("LockState", x3.ToLower());
                        this.RaiseEvent(singleDoorEvent);

                        //Process a door online event as well
                        UEventArgs newOnlineEvent = new UEventArgs();
                        // Sends a door-level online event with the same controller and
                        // subcontroller as the status event, so each status refresh gives two
                        // events.
                        newOnlineEvent.EventCode = "DO999";
                        newOnlineEvent.EventTime = singleDoorEvent.EventTime;
                        newOnlineEvent.ControllerID = singleDoorEvent.ControllerID;
                        newOnlineEvent.SubControllerID = singleDoorEvent.SubControllerID;
                        newOnlineEvent.Source = EventSource.Door;
                        newOnlineEvent.ExtraData.Add("LockType", deviceType.ToLower());
                        newOnlineEvent.ExtraData.Add("OnlineStatus", status.accessPoint.online.ToString().ToLower());

                        this.RaiseEvent(newOnlineEvent);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Helper method for AddOrModifyTimeschedule, generates the new day period
        /// </summary>
        private DayPeriod GenerateDayPeriod(UCommon.AccessControl.TimeInterval timeInterval, int timeScheduleID)
        {
            // Builds one day period holding a single time period from an interval already shifted
            // down by AddOrModifyTimeschedule. Schedule 26 with interval 0 gives the key
            // "001a-000000000000". 800 to 1730 becomes 8:00 to 17:30. It returns null when
            // StopTime is 0 or no weekday flag is set.
            DayPeriod retDays = null;
            if (timeInterval.StopTime != 0)
            {
                retDays = new DayPeriod();
                List<WeekDay> weekDays = new List<WeekDay>();
                var timePeriod = new TimePeriod();

                retDays.id = GetAssaAbloyID(string.Format("{0}-{1}", timeScheduleID.ToString("x4"), timeInterval.IntervalID.ToString("x12")), AssaAbloyIDType.DayPeriod);
                timePeriod.start = new LocalTime { hour = timeInterval.StartTime / 100, minute = timeInterval.StartTime % 100 };
                timePeriod.end = new LocalTime { hour = timeInterval.StopTime / 100, minute = timeInterval.StopTime % 100 };

                if (timeInterval.Monday)
                {
                    weekDays.Add(WeekDay.MONDAY);
                }
                if (timeInterval.Tuesday)
                {
                    weekDays.Add(WeekDay.TUESDAY);
                }
                if (timeInterval.Wedensday)
                {
                    weekDays.Add(WeekDay.WEDNESDAY);
                }
                if (timeInterval.Thursday)
                {
                    weekDays.Add(WeekDay.THURSDAY);
                }
                if (timeInterval.Friday)
                {
                    weekDays.Add(WeekDay.FRIDAY);
                }
                if (timeInterval.Saturday)
                {
                    weekDays.Add(WeekDay.SATURDAY);
                }
                if (timeInterval.Sunday)
                {
                    weekDays.Add(WeekDay.SUNDAY);
                }

                retDays.timePeriods = new TimePeriod[] { timePeriod };
                retDays.weekDays = weekDays.ToArray();
            }

            if (retDays == null || retDays.weekDays.Length == 0)
            {
                return null;
            }

            return retDays;
        }

        /// <summary>
        /// Turns a raw hex card read into a card number and facility code. Each format with this
        /// bit count is tried, and only a result held in CardLookupCache under that format's name
        /// counts as a match. With AlwaysDecodeCard set, an unmatched card is decoded with the
        /// default format. Otherwise the card number is given as the whole bit string's value and
        /// bit count, with no facility code.
        /// </summary>
        protected override void MatchCardLookupDatabase(string doorId, string cardRaw, int numBits, out string retCardNumber, out string retFacilityCode)
        {
            string cardNumber = string.Empty;
            string facilityCode = string.Empty;

            Logger.Debug(string.Format("Attempting to match card raw : {0}; Reported Number of Bits : {1}", cardRaw, numBits));

            var cardRaw2 = UConverter.HexToBinaryString(cardRaw);

            // Keeps only the last numBits bits of the raw value. For example, raw "1F" becomes
            // "00011111", and numBits 5 leaves "11111". If numBits is larger than the bit string
            // length, Substring throws; if it is -1 because no bit count was logged, the whole
            // bit string is kept.
            var card = numBits < 0 ? cardRaw2 : cardRaw2.Substring(cardRaw2.Length - numBits);

            // Patterns are matched on exact bit count, so a read with numBits -1 finds none unless
            // a pattern lists -1.
            var cardPatterns = AssaCardFormats.FindAll(x => x.NumBits == numBits);
            if (cardPatterns != null && cardPatterns.Count > 0)
            {
                // Prefers the format marked IsDefault. If none is marked, the first pattern for
                // this bit count is used.
                var defaultPatter = cardPatterns.FirstOrDefault(x => x.IsDefault);

                if (defaultPatter == null)
                {
                    defaultPatter = cardPatterns[0];
                }

                foreach (var p in cardPatterns)
                {
                    // Each field is a run of bits read from the left. With FacilityCodeOffset 1
                    // and FacilityCodeBits 8, the bits "00000101" give facility code 5. A pattern
                    // whose offsets go past the string's end throws.
                    var tCardNumber = card.Substring(p.CardNumberOffset, p.CardNumberBits);
                    var tFacilityCode = card.Substring(p.FacilityCodeOffset, p.FacilityCodeBits);

                    var tCardNumberLong = Convert.ToInt64(tCardNumber, 2);
                    var tFacilityCodeLong = Convert.ToInt64(tFacilityCode, 2);

                    if (CardLookupCache.Any(z => z.facilityCode == tFacilityCodeLong
                        && z.value.intValue == tCardNumberLong && z.format.ToString() == p.Name))
                    {
                        cardNumber = tCardNumberLong.ToString();
                        facilityCode = tFacilityCodeLong.ToString();
                        break;
                    }
                }

                if ((AlwaysDecodeCard) && (string.IsNullOrEmpty(cardNumber)))
                {
                    var tCardNumber = card.Substring(defaultPatter.CardNumberOffset, defaultPatter.CardNumberBits);
                    var tFacilityCode = card.Substring(defaultPatter.FacilityCodeOffset, defaultPatter.FacilityCodeBits);

                    var tCardNumberLong = Convert.ToInt64(tCardNumber, 2);
                    var tFacilityCodeLong = Convert.ToInt64(tFacilityCode, 2);

                    cardNumber = tCardNumberLong.ToString();
                    facilityCode = tFacilityCodeLong.ToString();

                }
            }

            if (string.IsNullOrEmpty(cardNumber))
            {
                // No match and no decode leaves the card number as "<value> - (26 Bits)" style
                // text and the facility code empty.
                cardNumber = string.Format(string.Format("{0} - ({1} Bits)", UConverter.BinaryToDecimalString(card), numBits));
            }

            retCardNumber = cardNumber;
            retFacilityCode = facilityCode;
        }

        /// <summary>
        /// Two day exceptions are equal when they fall on the same date and have the same number of
        /// time periods, and each period, compared by start and end hour and minute, appears on the
        /// other side. Null period arrays count as empty.
        /// </summary>
        private bool CheckHolidaysEqual(DayException dayExc1, DayException dayExc2)
        {
            if (dayExc1.localDate.month != dayExc2.localDate.month || dayExc1.localDate.year != dayExc2.localDate.year || dayExc1.localDate.dayOfMonth != dayExc2.localDate.dayOfMonth)
            {
                return false;
            }

            var tempPeriodsDE1 = new List<TimePeriod>();
            var tempPeriodsDE2 = new List<TimePeriod>();

            if (dayExc1.timePeriods != null)
            {
                tempPeriodsDE1.AddRange(dayExc1.timePeriods);
            }
            if (dayExc2.timePeriods != null)
            {
                tempPeriodsDE2.AddRange(dayExc2.timePeriods);
            }
            
            if (tempPeriodsDE1.Count != tempPeriodsDE2.Count)
            {
                return false;
            }

            foreach (var tp in tempPeriodsDE1)
            {
                if (!tempPeriodsDE2.Any(z => z.start.hour == tp.start.hour && z.start.minute == tp.start.minute
                    && z.end.hour == tp.end.hour && z.end.minute == tp.end.minute))
                {
                    return false;
                }
            }

            foreach (var tp in tempPeriodsDE2)
            {
                if (!tempPeriodsDE1.Any(z => z.start.hour == tp.start.hour && z.start.minute == tp.start.minute
                    && z.end.hour == tp.end.hour && z.end.minute == tp.end.minute))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Compares weekday counts and sets and time period counts, then checks the periods' start
        /// and end hours and minutes. GenerateDayPeriod always builds one time period, so for those
        /// the check is whether that single start and end match.
        /// </summary>
        private bool CheckDayPeriodIsEqual(DayPeriod dp1, DayPeriod dp2)
        {
            var newDp = new List<TimePeriod>();
            var oldDp = new List<TimePeriod>();

            var newWeekDays = new List<WeekDay>();
            var oldWeekDays = new List<WeekDay>();

            if (dp1.weekDays != null && dp1.weekDays.Length != 0)
            {
                newWeekDays.AddRange(dp1.weekDays);
            }
            if (dp2.weekDays != null && dp2.weekDays.Length != 0)
            {
                oldWeekDays.AddRange(dp2.weekDays);
            }

            if (newWeekDays.Count != oldWeekDays.Count)
            {
                return false;
            }

            if (dp1.timePeriods != null && dp1.timePeriods.Length != 0)
            {
                newDp.AddRange(dp1.timePeriods);
            }

            if (dp2.timePeriods != null && dp2.timePeriods.Length != 0)
            {
                oldDp.AddRange(dp2.timePeriods);
            }

            if (newDp.Count != oldDp.Count)
            {
                return false;
            }

            foreach (var weekDay in newWeekDays)
            {
                if (!oldWeekDays.Exists(z => z == weekDay))
                {
                    return false;
                }
            }

            foreach (var tp in newDp)
            {
                if (oldDp.Exists(z => z.start.hour != tp.start.hour || z.start.minute != tp.start.minute
                    || z.end.hour != tp.end.hour || z.end.minute != tp.end.minute))
                {
                    return false;
                }
            }

            foreach (var tp in oldDp)
            {
                if (newDp.Exists(z => z.start.hour != tp.start.hour || z.start.minute != tp.start.minute
                    || z.end.hour != tp.end.hour || z.end.minute != tp.end.minute))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Null flag and credential arrays are replaced with empty ones on both users, which
        /// changes the objects passed in. Users are identical when they have the same counts,
        /// cardholderId and id (case sensitive), and each credential and flag of user1 is found in
        /// user2.
        /// </summary>
        private bool IsUserIdentical(User user1, User user2)
        {
            if (user1.userFlags == null)
            {
                user1.userFlags = new UserFlag[0];
            }

            if (user2.userFlags == null)
            {
                user2.userFlags = new UserFlag[0];
            }

            if (user1.credentials == null)
            {
                user1.credentials = new Credential[0];
            }

            if (user2.credentials == null)
            {
                user2.credentials = new Credential[0];
            }

            if (user1.userFlags.Length != user2.userFlags.Length)
            {
                return false;
            }

            if (user1.credentials.Length != user2.credentials.Length)
            {
                return false;
            }

            if (user1.cardholderId != user2.cardholderId)
            {
                return false;
            }

            if (user1.id != user2.id)
            {
                return false;
            }

            foreach (var tempC in user1.credentials)
            {
                if (!user2.credentials.Any(a => tempC.facilityCode == a.facilityCode
                && tempC.value.intValue == a.value.intValue && tempC.value.intValueSpecified == a.value.intValueSpecified
                && tempC.value.stringValue == a.value.stringValue && tempC.format == a.format))
                {
                    return false;
                }
            }

            foreach (var tempF in user1.userFlags)
            {
                if (!user2.userFlags.Any(a => tempF == a))
                {
                    return false;
                }
            }

            return true;
        }


        /// <summary>
        /// This method takes a card/credtial type and returns a DSR credential format
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        private CredentialFormat GetAssaAbloyFormat(AssaCardType s)
        {
            // Maps each AssaCardType to the CredentialFormat of the same card, and any other value
            // to UNKNOWN.
            CredentialFormat retFormat = CredentialFormat.UNKNOWN;

            switch (s)
            {
                case AssaCardType.Corporate_1000:
                    retFormat = CredentialFormat.CORPORATE_1000;
                    break;
                case AssaCardType.Corporate_1000_48:
                    retFormat = CredentialFormat.CORPORATE_1000_48;
                    break;
                case AssaCardType.Dallas:
                    retFormat = CredentialFormat.DALLAS;
                    break;
                case AssaCardType.HID_Proprietary_33_bit:
                    retFormat = CredentialFormat.HID_33_BIT_PROPRIETARY;
                    break;
                case AssaCardType.HID_Proprietary_34_bit:
                    retFormat = CredentialFormat.HID_34_BIT_PROPRIETARY;
                    break;
                case AssaCardType.Magstripe:
                    retFormat = CredentialFormat.MAGNETIC;
                    break;
                case AssaCardType.Magstripe_Track_2:
                    retFormat = CredentialFormat.MAGNETIC_TRACK_2;
                    break;
                case AssaCardType.Mifare_1K:
                    retFormat = CredentialFormat.MIFARE_CLASSIC_1_K;
                    break;
                case AssaCardType.Mifare_4K:
                    retFormat = CredentialFormat.MIFARE_CLASSIC_4_K;
                    break;
                case AssaCardType.Mifare_Desfire:
                    retFormat = CredentialFormat.MIFARE_DESFIRE;
                    break;
                case AssaCardType.Mifare_Ultralight:
                    retFormat = CredentialFormat.MIFARE_ULTRALIGHT;
                    break;
                case AssaCardType.PIN:
                    retFormat = CredentialFormat.PIN_CODE;
                    break;
                case AssaCardType.PROX_H10301:
                    retFormat = CredentialFormat.PROX_H_10301;
                    break;
                case AssaCardType.PROX_H10302:
                    retFormat = CredentialFormat.PROX_H_10302;
                    break;
                case AssaCardType.PROX_H10304:
                    retFormat = CredentialFormat.PROX_H_10304;
                    break;
                case AssaCardType.PROX_Raw:
                    retFormat = CredentialFormat.PROX_RAW;
                    break;
                case AssaCardType.SID_0_CID_32:
                    retFormat = CredentialFormat.SID_0_CID_32;
                    break;
                case AssaCardType.SID_0_CID_64:
                    retFormat = CredentialFormat.SID_0_CID_64;
                    break;
                case AssaCardType.SID_32_CID_32:
                    retFormat = CredentialFormat.SID_32_CID_32;
                    break;
                case AssaCardType.Solid_Dallas:
                    retFormat = CredentialFormat.SOLID_DALLAS;
                    break;
                default:
                    retFormat = CredentialFormat.UNKNOWN;
                    break;
            }

            return retFormat;
        }

        /// <summary>
        /// Creates a request uuid for a command
        /// </summary>
        /// <returns></returns>
        private DsrUUID GenerateRequestID()
        {
            // Every DSR write gets a new random GUID string as its request id.
            return new DsrUUID { requestId = Guid.NewGuid().ToString() };
        }

        /// <summary>
        /// Adds the mode when isNew is true and modifies it otherwise. The caller must know whether
        /// the DSR already has the mode.
        /// </summary>
        private void SaveAccessPointMode(AccessPointMode mode, bool isNew)
        {
            if (isNew)
            {
                AccessControlClient.addAccessPointMode(mode, GenerateRequestID());
            }
            else
            {
                AccessControlClient.modifyAccessPointMode(mode, GenerateRequestID());
            }
        }

        /// <summary>
        /// Returns the authorization id prefixes a person should hold, built from each access level
        /// id as 4 hex digits. A non-VIP gets the AuthorityLevel and DoubleTapLevel forms. A VIP
        /// gets the two VIP forms plus DoubleTapLevel, so a VIP joins the VIP authorizations
        /// instead of the plain ones.
        /// </summary>
        private List<string> GenerateUserAcls(Personnel p, bool isVip)
        {
            var tempAcls = new List<string>();

            foreach (var aId in p.AccessLevels)
            {
                if (isVip)
                {
                    tempAcls.Add(GetAssaAbloyID(aId.ToString("x4"), AssaAbloyIDType.VipAuthorityLevel));
                    tempAcls.Add(GetAssaAbloyID(aId.ToString("x4"), AssaAbloyIDType.DoubleTapVipAuthorityLevel));
                    tempAcls.Add(GetAssaAbloyID(aId.ToString("x4"), AssaAbloyIDType.DoubleTapLevel));
                }
                else
                {
                    tempAcls.Add(GetAssaAbloyID(aId.ToString("x4"), AssaAbloyIDType.AuthorityLevel));
                    tempAcls.Add(GetAssaAbloyID(aId.ToString("x4"), AssaAbloyIDType.DoubleTapLevel));
                }
            }
            return tempAcls;
        }

        /// <summary>
        /// Drains a lock's new logs by calling getNewLogs until it returns nothing, passing each
        /// batch's events to ProcessDsrLogEntries. It then refreshes the door's status if the lock
        /// is in DSRLocks. The lock's own clock is read on every pass.
        /// </summary>
        internal override void GetNewLogs(string lockId)
        {
            try
            {
                int logCount = 0;
                do
                {
                    var logEvents = AccessControlClient.getNewLogs(lockId);

                    if (logEvents == null || logEvents.Length == 0)
                    {
                        logCount = 0;
                    }
                    else
                    {
                        logCount = logEvents.Length;
                    }

                    var lockTime = AccessControlClient.getDateTime(lockId);

                    Logger.Debug(string.Format("GetNewLogs() for LockId {0}. There are [{1}] new logs", lockId, logCount));

                    var events = new List<DsrLogEntry>();

                    // A lock that is not in DSRLocks yet has no last event time, so all of its
                    // new logs are kept.
                    DSRLockInfo lockInfo;
                    DSRLocks.TryGetValue(lockId, out lockInfo);
                    // A null batch is treated as empty, and it ends the loop after this pass.
                    foreach (var logEntry in logEvents ?? new LogEntry[0])
                    {
                        var processedEntry = ProcessLogEntry(logEntry);
                        ConsoleLogger.Info(string.Format("GetNewLogs LockId : [{0}]; EventTime :[{1}]; event : [{2}]; LogFamily :[{3}]",
                            logEntry.origin.originId, logEntry.timeStamp.ToString(UConstants.DATE_FORMAT_STRING), logEntry.code, logEntry.family));
                        if (processedEntry != null)
                        {
                            if (processedEntry.EventCode != null)
                            {
                                // override the last event time to the time it checked 
                                if (lockInfo != null && lockTime < lockInfo.LastEventTime && !lockInfo.IsWifi)
                                {

                                    // For a non-WIFI lock whose clock is behind the stored
                                    // LastEventTime, the stored time is moved to each event's time
                                    // before the check below. Every event from such a lock is then
                                    // kept, not filtered as older.
                                    DSRLocks[lockId].LastEventTime = processedEntry.EventTime;
                                }

                                // Otherwise only events at or after the stored LastEventTime go
                                // through. An event with the same timestamp is kept.
                                if (lockInfo == null || DSRLocks[lockId].LastEventTime <= processedEntry.EventTime)
                                {
                                    events.Add(processedEntry);
                                }
                                else
                                {
                                    Logger.Debug("Skipping event due to it being older than the newest event");
                                }
                            }
                        }
                    }

                    ProcessDsrLogEntries(lockId, events);

                } while (logCount != 0);

                if (DSRLocks.ContainsKey(lockId))
                {
                    GetDoorStatus(lockId);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }


        /// <summary>
        /// Fetches a lock's logs between lastEventTime and an upper bound, keeps the entries that
        /// map to an event code, passes them on, and refreshes the door status. The lock must
        /// already be in DSRLocks: an unknown id throws at the lookup and is only logged.
        /// </summary>
        internal override void GetSingleLockEvents(string lockId, DateTime lastEventTime)
        {
            try
            {
                var clientTime = DateTime.Now;
                var lockTime = clientTime;

                //Wifi locks use the stored last event time instead of the lock's time
                var lockInfo = DSRLocks[lockId];
                // A WIFI lock's clock is not read, and the lower bound is moved to 300 ms after
                // the stored LastEventTime, so the last event already seen is not fetched again.
                if (!lockInfo.IsWifi)
                {
                    lockTime = AccessControlClient.getDateTime(lockId);
                }
                else
                {
                    Logger.Info(string.Format(
                        "Detected WIFI lock, using stored LastEventTime [{0}] instead of incoming event time[{1}].",
                        lockInfo.LastEventTime, LastEventTime));
                    lastEventTime = DSRLocks[lockId].LastEventTime.AddMilliseconds(300);
                }

                // The upper bound is never earlier than this host's time. A lock at 09:59 with the
                // host at 10:00 gives 10:00. A lock at 10:05 with lastEventTime 10:06 gives
                // 10:06:00.3.
                if (lockTime < clientTime)
                {
                    lockTime = clientTime;
                }
                else
                {
                    //If the time is bogus we'll stay in an infinite loop, so
                    //makes sure to move the bounds by at-least 300ms after each iteration
                    if (lockTime <= lastEventTime)
                    {
                        lockTime = lastEventTime.AddMilliseconds(300);
                    }
                }


                Logger.Info(string.Format("GetSingleLockEvents - Address : {0}.{1}.{2} - LockID : {3}; Retrieving events from : {4} to {5}", DriverID, ControllerID, lockInfo.SubcontrollerAddress,
                    lockId, lastEventTime.ToString(UConstants.DATE_FORMAT_STRING), lockTime.ToString(UConstants.DATE_FORMAT_STRING)));

                var events = new List<DsrLogEntry>();
                var eventLogs = AccessControlClient.getLogsByDate(lockId, lastEventTime, lockTime);

                Logger.Info(string.Format("{0}.{1}.{2}; LockId : {3} Retrieved {4} events",
                    DriverID, ControllerID, lockInfo.SubcontrollerAddress, lockId, eventLogs.Length));

                foreach (var l in eventLogs)
                {
                    var tLog = ProcessLogEntry(l);
                    if (tLog != null)
                    {
                        if (tLog.EventCode != null)
                        {
                            events.Add(tLog);
                        }
                    }

                }

                ProcessDsrLogEntries(lockId, events);

                if (DSRLocks.ContainsKey(lockId))
                {
                    GetDoorStatus(lockId);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Turns one DSR log entry into a DsrLogEntry. It returns null for entries outside the
        /// GENERAL family, family 0 or the listed alarms, and also when an error hits before the
        /// record is made. An error after that returns the record without an EventCode. Both
        /// callers drop records without an EventCode, as they drop codes mapped to nothing.
        /// </summary>
        internal DsrLogEntry ProcessLogEntry(LogEntry e)
        {
            DsrLogEntry retLogEntry = null;
            try
            {
                Logger.Debug(string.Format("LockID : {0}; Family : {1}; Code : {2}", e.origin.originId, e.family, e.code));
                if (e.family == LogFamily.GENERAL || e.family == 0 || AlarmEventNeedsProcessing(e))
                {

                    retLogEntry = new DsrLogEntry();

                    var lockId = e.origin.originId;

                    retLogEntry.EventTime = e.timeStamp;
                    retLogEntry.LockId = e.origin.originId;
                    retLogEntry.CredentialNumber = string.Empty;
                    string credId = null;
                    string card = null;
                    // -1 stands for no bit count logged. MatchCardLookupDatabase then keeps the
                    // whole bit string.
                    int cardBits = -1;

                    if (e.logData != null)
                    {
                        var loggedUserId = e.logData.FirstOrDefault(x => x.name.Equals("userId", StringComparison.OrdinalIgnoreCase) && x.value != null);
                        var loggedCardId = e.logData.FirstOrDefault(x => x.name.Equals("primaryCredential", StringComparison.OrdinalIgnoreCase) && x.value != null);
                        var loggedBits = e.logData.FirstOrDefault(x => x.name.Equals("primaryCredentialBits", StringComparison.OrdinalIgnoreCase) && x.value != null);

                        if (loggedUserId != null)
                        {
                            credId = loggedUserId.value.stringValue;
                        }

                        if (loggedCardId != null)
                        {
                            card = loggedCardId.value.stringValue;
                        }

                        if(loggedBits != null)
                        {
                            cardBits = int.Parse(loggedBits.value.stringValue);
                        }

                    }

                    // A logged user id is split on '-'. The fifth part, read as hex, becomes the
                    // card number and the first becomes the credential id: "000a-b-c-d-00ff" gives
                    // credential 10 and card 255. A user id of "0" counts as none, and the raw
                    // card value is decoded instead.
                    if (!string.IsNullOrEmpty(credId) && credId != "0")
                    {
                        var parts = credId.Split('-');
                        retLogEntry.CredentialNumber = Convert.ToInt32(parts[4], 16).ToString();
                        retLogEntry.CredentialId = Convert.ToInt32(parts[0], 16).ToString();
                    }
                    else if (!string.IsNullOrEmpty(card))
                    {
                        string cardNumber = string.Empty;
                        string facilityCode = string.Empty;

                        MatchCardLookupDatabase(lockId, card, cardBits, out cardNumber, out facilityCode);

                        retLogEntry.CredentialNumber = cardNumber;
                        retLogEntry.FacilityCode = facilityCode;
                    }

                    switch (e.code)
                    {
                        case LogCode.BATTERY_CHECK_ERROR: retLogEntry.EventCode = AssaLogCode.BATTERY_CHECK_ERROR; break;
                        // Listed codes without their own case, and the access point lifecycle
                        // codes, leave EventCode null so the entry is skipped.
                        default:
                        case LogCode.ACCESSPOINT_CREATED:
                        case LogCode.ACCESSPOINT_REPLACED:
                        case LogCode.ACCESSPOINT_CONFIRMED:
                        case LogCode.ACCESSPOINT_UNCONFIRMED:
                        case LogCode.ACCESSPOINT_ONLINE:
                        case LogCode.ACCESSPOINT_OFFLINE:
                            //Irrelevant event, skip it
                            break;
                        case LogCode.ACCESS_DENIED_PASSAGE: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_PASSAGE; break;
                        case LogCode.ACCESS_DENIED_BUSY: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_BUSY; break;
                        case LogCode.ACCESS_DENIED: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED; break;
                        case LogCode.ACCESS_DENIED_PANIC: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_PANIC; break;
                        case LogCode.ACCESS_DENIED_LOCKOUT: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_LOCKOUT; break;
                        case LogCode.ACCESS_DENIED_BOLTED: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_BOLTED; break;
                        case LogCode.ACCESS_DENIED_PRIVACY: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_PRIVACY; break;
                        case LogCode.ACCESS_DENIED_EXPIRED: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_EXPIRED; break;
                        case LogCode.ACCESS_DENIED_SCHEDULE: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_SCHEDULE; break;
                        case LogCode.ACCESS_DENIED_SUSPENDED: retLogEntry.EventCode = AssaLogCode.ACCESS_DENIED_SUSPENDED; break;
                        case LogCode.ACCESS_GRANTED: retLogEntry.EventCode = AssaLogCode.ACCESS_GRANTED; break;
                        case LogCode.ACCESS_GRANTED_DEADBOLT_OVERRIDE: retLogEntry.EventCode = AssaLogCode.ACCESS_GRANTED_DEADBOLT_OVERRIDE; break;
                        case LogCode.ACCESS_GRANTED_NOTIFY: retLogEntry.EventCode = AssaLogCode.ACCESS_GRANTED_NOTIFY; break;
                        case LogCode.ACCESS_GRANTED_ONE_TIME_USER: retLogEntry.EventCode = AssaLogCode.ACCESS_GRANTED_ONE_TIME_USER; break;
                        case LogCode.ACCESS_GRANTED_REMOTEUNLOCK: retLogEntry.EventCode = AssaLogCode.ACCESS_GRANTED_REMOTEUNLOCK; break;
                        case LogCode.DOOR_BOLTRETRACTED: retLogEntry.EventCode = AssaLogCode.DOOR_BOLTRETRACTED; break;
                        case LogCode.DOOR_BOLTTHROWN: retLogEntry.EventCode = AssaLogCode.DOOR_BOLTTHROWN; break;
                        case LogCode.PRIVACY_START: retLogEntry.EventCode = AssaLogCode.PRIVACY_START; break;
                        case LogCode.PRIVACY_END: retLogEntry.EventCode = AssaLogCode.PRIVACY_END; break;
                        case LogCode.ACCESS_INVALIDENTRY: retLogEntry.EventCode = AssaLogCode.ACCESS_INVALIDENTRY; break;
                        case LogCode.ACCESS_KEYOVERRIDE: retLogEntry.EventCode = AssaLogCode.ACCESS_KEYOVERRIDE; break;
                        case LogCode.DOOR_FORCED: retLogEntry.EventCode = AssaLogCode.DOOR_FORCED; break;
                        case LogCode.DOOR_HELD: retLogEntry.EventCode = AssaLogCode.DOOR_HELD; break;
                        case LogCode.ACCESSPOINT_RXHELD: retLogEntry.EventCode = AssaLogCode.ACCESSPOINT_RXHELD; break;
                        case LogCode.DOOR_OPEN: retLogEntry.EventCode = AssaLogCode.DOOR_OPEN; break;
                        case LogCode.DOOR_CLOSE: retLogEntry.EventCode = AssaLogCode.DOOR_CLOSE; break;
                        case LogCode.MODE_SECURED: retLogEntry.EventCode = AssaLogCode.MODE_SECURED; break;
                        case LogCode.BATTERY_WARN: retLogEntry.EventCode = AssaLogCode.BATTERY_WARN; break;
                        case LogCode.BATTERY_CRITICAL: retLogEntry.EventCode = AssaLogCode.BATTERY_CRITICAL; break;
                        case LogCode.BATTERY_DEPLETED: retLogEntry.EventCode = AssaLogCode.BATTERY_DEPLETED; break;
                        case LogCode.BATTERY_REPLACED: retLogEntry.EventCode = AssaLogCode.BATTERY_REPLACED; break;
                        case LogCode.MODE_PANIC: retLogEntry.EventCode = AssaLogCode.MODE_PANIC; break;
                        case LogCode.MODE_PASSAGE_USER: retLogEntry.EventCode = AssaLogCode.MODE_PASSAGE_USER; break;
                        case LogCode.MODE_PASSAGE_TIMED: retLogEntry.EventCode = AssaLogCode.MODE_PASSAGE_TIMED; break;
                        case LogCode.MODE_PASSAGE: retLogEntry.EventCode = AssaLogCode.MODE_PASSAGE; break;
                        case LogCode.MODE_PANIC_END: retLogEntry.EventCode = AssaLogCode.MODE_PANIC_END; break;
                        case LogCode.MODE_NORMAL: retLogEntry.EventCode = AssaLogCode.MODE_NORMAL; break;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            return retLogEntry;
        }

        /// <summary>
        /// Accepts only ALARM-family entries whose code is in ALARM_EVENTS. Anything that is not a
        /// LogEntry becomes null in the cast and throws when its family is read.
        /// </summary>
        protected override bool AlarmEventNeedsProcessing(object alarmEntry)
        {
            var result = false;

            var dsrEntry = alarmEntry as LogEntry;

            if (dsrEntry.family == LogFamily.ALARM)
            {
                result = ALARM_EVENTS.Contains(dsrEntry.code);
            }

            return result;
        }

        /// <summary>
        /// Pulses the door open with a value of 5000. A failure is logged only.
        /// </summary>
        protected override void MomentaryUnlockDoor(string doorID)
        {

            try
            {
                AccessControlClient.pulseOpen(doorID, 5000);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Keeps one always-on access point mode per reader mode, keyed by the mode's number, and
        /// moves the door into it. The door is first taken out of the other always-on modes. Unlock
        /// and the lock-type modes then remove this mode and unlock or lock the door. The access
        /// modes set the mode's type, save it and lock the door. A mode value with no case only
        /// does the moves.
        /// </summary>
        protected override void ChangeReaderMode(string doorID, ReaderMode readerMode)
        {

            try
            {
                var tempApModeIds = AccessControlClient.getAccessPointModeIds();
                AccessPointMode[] currentApModes = null;
                var doorList = new List<string>();

                AccessPointMode tempMode = null;

                // The key is the reader mode's integer as 12 hex digits under the ReaderMode id
                // type, so every door set to the same reader mode shares one DSR mode.
                var scheduledModeID = GetAssaAbloyID(((int)readerMode).ToString("x12"), AssaAbloyIDType.ReaderMode);

                bool newEntry = false;

                if (tempApModeIds != null && tempApModeIds.Length != 0)
                {
                    currentApModes = AccessControlClient.findAccessPointModes(tempApModeIds);
                }

                //Remove door from any conflicting door groups
                //We don't remove it from the scheduled mode because we'll need it to
                //process that scheduled door mode when we remove this group (back to normal/scheduled mode)
                if (currentApModes != null && currentApModes.Length != 0)
                {
                    // Modes on other schedules are left alone, so the door keeps its scheduled
                    // mode. The door is not removed from the mode that matches this reader mode.
                    foreach (var ap in currentApModes)
                    {
                        // The door is taken out of other always-on modes so that they do not
                        // conflict with the new mode. Each changed mode is written back to the router.
                        if (ap.scheduleId == ALWAYS_TIME_SCHEDULE && ap.id != scheduledModeID)
                        {
                            if (ap.accessPointIds != null && ap.accessPointIds.Contains(doorID))
                            {
                                doorList.Clear();
                                doorList.AddRange(ap.accessPointIds);
                                doorList.Remove(doorID);
                                ap.accessPointIds = doorList.ToArray();
                                AccessControlClient.modifyAccessPointMode(ap, GenerateRequestID());
                            }
                        }
                        else if (ap.id == scheduledModeID)
                        {
                            tempMode = ap;
                        }
                    }
                }

                //Possibly a door that exists without a daily schedule?
                if (tempMode == null)
                {
                    // A new mode is built in memory only. The switch below saves it for the access
                    // modes and drops it for Unlock and the lock modes.
                    tempMode = new AccessPointMode();
                    tempMode.scheduleId = ALWAYS_TIME_SCHEDULE;
                    tempMode.accessPointIds = new string[] { doorID };
                    tempMode.id = scheduledModeID;
                    newEntry = true;
                }
                else
                {
                    doorList.Clear();
                    if (tempMode.accessPointIds != null)
                    {
                        doorList.AddRange(tempMode.accessPointIds);
                    }

                    // An existing mode gains the door and is saved now. Unlock and the lock modes
                    // may then remove that same mode right after.
                    if (!doorList.Contains(doorID))
                    {
                        doorList.Add(doorID);
                        tempMode.accessPointIds = doorList.ToArray();
                        AccessControlClient.modifyAccessPointMode(tempMode, GenerateRequestID());
                    }
                }


                switch (readerMode)
                {
                    //Door unlock
                    case ReaderMode.Unlock:
                        // Removes the whole reader-mode entry, with any other doors listed in it,
                        // and then sends a direct unlock to this door.
                        if (!newEntry)
                        {
                            AccessControlClient.removeAccessPointMode(tempMode.id, GenerateRequestID());
                        }
                        tempMode = null;
                        newEntry = false;
                        AccessControlClient.unlock(doorID);
                        break;
                    //Door Lock
                    case ReaderMode.LOCK:
                    //Door card only
                    case ReaderMode.Card_Only:
                    //Door secure
                    case ReaderMode.SECURE:
                    //Door AuthenticationOnly mode
                    case ReaderMode.BADGE_READ_ONLY:
                        // Same as Unlock, but sends a direct lock. All four of these reader modes
                        // end the same way.
                        if (!newEntry)
                        {
                            AccessControlClient.removeAccessPointMode(tempMode.id, GenerateRequestID());
                        }
                        tempMode = null;
                        newEntry = false;
                        AccessControlClient.@lock(doorID);
                        break;
                    // The access mode types are set on the mode, which is saved to the router, and
                    // the door is then locked.
                    case ReaderMode.ACCESS1_MODE:
                        // The mode's type is set and the mode is added or modified, depending on
                        // whether it already existed. Then the door is locked.
                        tempMode.accessPointModeType = AccessPointModeType.ACCESSMODE_PRIMARY;
                        SaveAccessPointMode(tempMode, newEntry);
                        AccessControlClient.@lock(doorID);
                        break;
                    case ReaderMode.OR_MODE:
                        tempMode.accessPointModeType = AccessPointModeType.ACCESSMODE_PRIMARY_OR_SECONDARY;
                        SaveAccessPointMode(tempMode, newEntry);
                        AccessControlClient.@lock(doorID);
                        break;
                    case ReaderMode.AND_MODE:
                        tempMode.accessPointModeType = AccessPointModeType.ACCESSMODE_PRIMARY_THEN_SECONDARY;
                        SaveAccessPointMode(tempMode, newEntry);
                        AccessControlClient.@lock(doorID);
                        break;
                    case ReaderMode.TWO_READER_UNLOCK_MODE:
                        tempMode.accessPointModeType = AccessPointModeType.ACCESSMODE_PRIMARY_AND_SECONDARY;
                        SaveAccessPointMode(tempMode, newEntry);
                        AccessControlClient.@lock(doorID);
                        break;
                    case ReaderMode.FIRST_PERSON_THROUGH:
                        tempMode.accessPointModeType = AccessPointModeType.FIRST_PERSON_THROUGH;
                        SaveAccessPointMode(tempMode, newEntry);
                        AccessControlClient.@lock(doorID);
                        break;
                }

            }
            catch (Exception ex)
            {
                Logger.Error(ex, string.Format("ChangeReaderMode() - Controller :[{0}; LockID: [{1}]; Reader Mode : [{2}]\n", ControllerID, doorID, readerMode));
            }
        }

        /// <summary>
        /// Maps a host card type display name, with two spaces after "Assa Lock:", to a credential
        /// format. Other strings are parsed as a format name ignoring case, so "prox_raw" gives
        /// PROX_RAW. When that parse fails, TryParse sets retFormat to the enum's zero value.
        /// </summary>
        protected override object GetAssaAbloyFormat(string cardType)
        {
            //Filter out invalid credentials (credentials that AssaAbloy does not recognize)
            CredentialFormat retFormat = CredentialFormat.UNKNOWN;

            switch (cardType)
            {
                case "Assa Lock:  Corporate 1000":
                    retFormat = CredentialFormat.CORPORATE_1000;
                    break;
                case "Assa Lock:  Corporate 1000 - 48 bit":
                    retFormat = CredentialFormat.CORPORATE_1000_48;
                    break;
                case "Assa Lock:  Dallas":
                    retFormat = CredentialFormat.DALLAS;
                    break;
                case "Assa Lock:  HID Proprietary 33 Bit":
                    retFormat = CredentialFormat.HID_33_BIT_PROPRIETARY;
                    break;
                case "Assa Lock:  HID Proprietary 34 Bit":
                    retFormat = CredentialFormat.HID_34_BIT_PROPRIETARY;
                    break;
                case "Assa Lock:  Magstripe":
                    retFormat = CredentialFormat.MAGNETIC;
                    break;
                case "Assa Lock:  Magstripe Track 2":
                    retFormat = CredentialFormat.MAGNETIC_TRACK_2;
                    break;
                case "Assa Lock:  Mifare 1K":
                    retFormat = CredentialFormat.MIFARE_CLASSIC_1_K;
                    break;
                case "Assa Lock:  Mifare 4K":
                    retFormat = CredentialFormat.MIFARE_CLASSIC_4_K;
                    break;
                case "Assa Lock:  Mifare Desfire":
                    retFormat = CredentialFormat.MIFARE_DESFIRE;
                    break;
                case "Assa Lock:  Mifare Ultralight":
                    retFormat = CredentialFormat.MIFARE_ULTRALIGHT;
                    break;
                case "Assa Lock:  PIN":
                    retFormat = CredentialFormat.PIN_CODE;
                    break;
                case "Assa Lock:  Prox H10301":
                    retFormat = CredentialFormat.PROX_H_10301;
                    break;
                case "Assa Lock:  Prox H10302":
                    retFormat = CredentialFormat.PROX_H_10302;
                    break;
                case "Assa Lock:  Prox H10304":
                    retFormat = CredentialFormat.PROX_H_10304;
                    break;
                case "Assa Lock:  Prox RAW":
                    retFormat = CredentialFormat.PROX_RAW;
                    break;
                case "Assa Lock:  SID 0 CID 32":
                    retFormat = CredentialFormat.SID_0_CID_32;
                    break;
                case "Assa Lock:  SID 0 CID 64":
                    retFormat = CredentialFormat.SID_0_CID_64;
                    break;
                case "Assa Lock:  SID 32 CID 32":
                    retFormat = CredentialFormat.SID_32_CID_32;
                    break;
                case "Assa Lock:  Solid Dallas":
                    retFormat = CredentialFormat.SOLID_DALLAS;
                    break;
                default:
                    Enum.TryParse(cardType, true, out retFormat);
                    break;
            }

            return retFormat;
        }
    }
}
