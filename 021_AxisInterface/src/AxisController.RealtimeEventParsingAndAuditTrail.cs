/*
 * Turns Axis controller event data into pipe-delimited event lines for the host and keeps a stored
 * last-event timestamp. ParseRealtimeEvents handles pushed notification XML, first refreshing
 * cached door, access point and I/O lists. GetAuditTrail pages through the device event log from a
 * start date, sorts the events and maps the same kinds of topics. Both map a door or access point
 * token to a point ID, resolve credential tokens to card numbers through GetCredentialInfo and the
 * AxisManager cache under _credentialLockObject, and collect lines in one ISMessage raised once
 * through EventAvailable. Both also read and write VirtualInputs and write the newest event time
 * to the ini file under the controller's serial number.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Security;
using System.Security.Authentication;
using System.ServiceModel;
using System.Xml;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace AxisInterface
{
    partial class AxisController : WebAccessControlController
    {
        #region Private Methods

        /// <summary>
        /// Converts one batch of notification nodes into event lines and raises them as a single
        /// message. Each node's topic and its SimpleItem name/value pairs select a reason code, and
        /// every line has the layout code|date|controllerID|kind|point|value. Any exception, such
        /// as a missing SimpleItem, a repeated item name or an unparsable number, is logged at WARN
        /// and ends the whole call. In that case lines gathered from earlier nodes are not raised
        /// and the stored event date is not moved.
        /// </summary>
        void ParseRealtimeEvents(XmlNodeList xmlNodes, XmlNamespaceManager nsMgr)
        {
            string topic = string.Empty;
            bool propertyOperationInit = false;
            // Stays MinValue if the node list is empty; otherwise it ends up holding the last
            // node's time, which is then compared against the stored event date.
            DateTime eventUtcTime = DateTime.MinValue;
            Dictionary<string, string> eventData = new Dictionary<string, string>();
            // -1 means no door or access point token was found, and it is written into the line as
            // -1.
            int pointID = -1;
            string eventDate;
            string creds = string.Empty;
            string card = string.Empty;
            short ioToken = 0;

            // One message gathers the lines of every node in the batch; each line is keyed by a
            // fresh GUID string so identical lines do not replace each other.
            ISMessage eventMessage = new ISMessage();
            
            eventMessage.ControllerID = _controllerID;
            eventMessage.CommandType = ISCommandType.Events;
            eventMessage.IPAddress = Address;
            eventMessage.PointType = ISPoint.None;
            string reasonCode = string.Empty;

            #region Update Points
            try
            {
                // topic is still empty at this point, so the lists are loaded only when the cache
                // is null. Firmware 1.50 and later use the current services.
                if ((_doors == null) || (topic.Contains("Configuration")))
                {
                    if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
                    {
                        _axisDoorService.GetDoorList(null, null, out _doors);
                        _axisDoorService.GetDoorConfigurationList(null, null, out _doorConfigList);
                        _pacsAxisService.GetAccessPointList(null, null, out _accessPoints);
                        _ioAssign = _axisIOService.GetIoAssignmentList();
                    }
                }

                // Legacy lists cover firmware up to 1.50. A device reporting exactly 1.50 passes
                // both version tests, so both sets of lists are loaded for it and _ioAssign is
                // fetched in both blocks.
                if ((_doorsLegacy == null) || (topic.Contains("Configuration")))
                {
                    if (MajorFirmware == 1 && MinorFirmware <= 50)
                    {
                        _doorControlServiceLegacy.GetDoorList(null, null, out _doorsLegacy);
                        _axisDoorServiceLegacy.GetDoorConfigurationList(null, null, out _doorConfigListLegacy);
                        _pacsServiceLegacy.GetAccessPointList(null, null, out _accessPointsLegacy);
                        _ioAssign = _axisIOService.GetIoAssignmentList();
                    }
                }
                #endregion

                #region Get Topic Event

                // Nodes are handled in list order, so the time used for the stored date at the end
                // is the last node's, not necessarily the latest one.
                foreach (XmlNode xmlNode in xmlNodes)
                {
                    // The point ID, creds and key/value data are reset for each notification. card
                    // is not reset, so a value from an earlier node stays until something
                    // replaces it.
                    pointID = -1;
                    creds = string.Empty;
                    eventData.Clear();

                    #region Get Topic
                    // SelectSingleNode returns null when a node has no Topic or Message element,
                    // and the dereference then throws, which ends the batch.
                    topic = xmlNode.SelectSingleNode(".//wsnt:Topic", nsMgr).InnerText;
                    eventUtcTime = DateTime.Parse(xmlNode.SelectSingleNode(".//tt:Message", nsMgr).Attributes["UtcTime"].Value);
                    // True only when the Message element carries PropertyOperation="Initialized";
                    // the port and virtual input cases below emit nothing for such messages.
                    propertyOperationInit = xmlNode.SelectSingleNode(".//tt:Message", nsMgr).Attributes["PropertyOperation"] != null &&
                        xmlNode.SelectSingleNode(".//tt:Message", nsMgr).Attributes["PropertyOperation"].Value.ToString().Equals("Initialized");
                    // With UseServerTime the parsed time is formatted as is, with two spaces
                    // between date and time; otherwise it goes through the controller's POSIX zone
                    // string, with daylight saving applied when DSTEnabled is set.
                    eventDate = UseServerTime ? eventUtcTime.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, eventUtcTime.ToUniversalTime(), DSTEnabled);
                    // Cleared per node; every case that uses it sets it before building its line.
                    reasonCode = string.Empty;
                    #endregion
                    #region Handle Topic

                    //Check if the topic has some data inside
                    if (topic.Contains("AccessControl") || topic.Contains("Door") || topic.Contains("Device"))
                    {
                        // Every SimpleItem under the node is copied by Name; Dictionary.Add throws
                        // on a repeated Name, which abandons the batch.
                        foreach (XmlNode node in xmlNode.SelectNodes(".//tt:SimpleItem", nsMgr))
                        {
                            eventData.Add(node.Attributes["Name"].Value, node.Attributes["Value"].Value);
                        }

                        //Get card data from tokens
                        if (eventData.ContainsKey("Card"))
                            card = eventData["Card"];

                        // Checked after Card, so when both items are present the hex value wins.
                        if (eventData.ContainsKey("CardNrHex"))
                            card = eventData["CardNrHex"];

                        //Get Point ID from Tokens
                        if (eventData.ContainsKey("DoorToken"))
                        {
                            string doorToken = eventData["DoorToken"];
                            // Token lookup follows the same 1.50 firmware split as the cached
                            // lists. DoorToken takes precedence over AccessPointToken.
                            pointID = MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50) ?
                                            TokenToID(doorToken, TokenType.DoorToken) : TokenToIDLegacy(doorToken, TokenType.DoorToken);
                        }
                        else if (eventData.ContainsKey("AccessPointToken"))
                        {
                            string accessPointToken = eventData["AccessPointToken"];
                            pointID = MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50) ?
                                            TokenToID(accessPointToken, TokenType.AccessPointToken) : TokenToIDLegacy(accessPointToken, TokenType.AccessPointToken);
                        }

                        //Handling credential tokens
                        if (eventData.ContainsKey("CredentialToken"))
                        {
                            // The lock keeps the cache check, the device query and the second
                            // cache read together; GetAuditTrail takes the same lock around its
                            // query.
                            lock (_credentialLockObject)
                            {
                                // Only an uncached token triggers a device query;
                                // GetCredentialInfo caches the card number when it finds one, so
                                // the read below picks it up.
                                if (string.IsNullOrEmpty(AxisManager.Instance.GetCredentialInfo(eventData["CredentialToken"])))
                                {
                                    creds = GetCredentialInfo(eventData["CredentialToken"]);
                                }
                                //use the retrieved card number to log the attempt
                                //if there is no card number, no credential was found.  
                                var holder = AxisManager.Instance.GetCredentialInfo(eventData["CredentialToken"]);
                                // Example: token "abc" cached as card "12345" logs 12345; if the
                                // device had no CardNr for it, the line carries "abc" itself.
                                creds = !string.IsNullOrEmpty(holder) ? holder : eventData["CredentialToken"];
                            }
                        }
                        else if (eventData.ContainsKey("CardNr"))
                        {
                            // Used only when the node has no CredentialToken.
                            creds = eventData["CardNr"];
                        }
                        #endregion
                    }
                    // Topics keep their namespace prefixes, so they must match exactly; a topic
                    // not listed adds no line for that node.
                    switch (topic)
                    {
                        case "tns1:Device/tnsaxis:Casing/Open":
                            #region Door Open Close Event
                            // eventData["Open"] throws if the item is missing. Open=0 gives PO010,
                            // any other value PO011; the point and value fields are left empty.
                            reasonCode = eventData["Open"] == "0" ? "PO010" : "PO011";
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"{reasonCode}|{eventDate}|{_controllerID.ToString()}|IO|||");
                            break;
                        #endregion
                        case "tns1:Device/tnsaxis:IO/Port":
                            #region IO Port Event
                            // Port -1 is skipped. The line reports the port plus one: port "0"
                            // with state "1" becomes IO002 on point 1, and a non-numeric port
                            // makes int.Parse throw.
                            if (eventData["port"] != "-1" && !propertyOperationInit)
                            {
                                reasonCode = eventData["state"] == "0" ? "IO001" : "IO002";
                                eventMessage.results.Add(Guid.NewGuid().ToString(),
                                    $"{reasonCode}|{eventDate}|{_controllerID.ToString()}|IO|{(int.Parse(eventData["port"]) + 1).ToString()}|{eventData["state"]}");
                            }
                            break;
                        #endregion
                        case "tns1:Device/tnsaxis:IO/VirtualPort":
                            #region IO Virtual Port Event
                            // Virtual ports are reported with the device's own number, without
                            // adding one.
                            if (eventData["port"] != "-1" && !propertyOperationInit)
                            {
                                reasonCode = eventData["state"] == "0" ? "IO001" : "IO002";
                                eventMessage.results.Add(Guid.NewGuid().ToString(),
                                    $"{reasonCode}|{eventDate}|{_controllerID.ToString()}|IO|{eventData["port"]}|{eventData["state"]}");
                            }
                            break;
                        #endregion
                        case "tns1:Device/tnsaxis:IO/VirtualInput":
                            #region IO Virtual Input Event
                            // short.Parse throws on a missing or non-numeric port, which ends the
                            // batch.
                            ioToken = short.Parse(eventData["port"]);

                            // Only virtual inputs 0 to 2 are stored and reported here; the granted
                            // case reads indexes from 20 + pointID as per-reader overrides.
                            if (ioToken != -1 && ioToken < 3 && !propertyOperationInit)
                            {
                                VirtualInputs[(UInt16)ioToken] = eventData["active"] == "1";

                                // active 0 gives OO001, any other value OO002.
                                reasonCode = eventData["active"] == "0" ? "OO001" : "OO002";
                                eventMessage.results.Add(Guid.NewGuid().ToString(),
                                    $"{reasonCode}|{eventDate}|{_controllerID.ToString()}|IO|{eventData["port"]}|{eventData["active"]}");
                            }
                            break;
                        #endregion
                        case "tns1:AccessControl/AccessNotTaken/Credential":
                            #region Credential Presented - Not Taken
                            // creds holds the cached card number, the raw credential token, the
                            // CardNr item, or empty, depending on which items the node carried.
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO022|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                            break;
                        #endregion
                        case "tns1:AccessControl/AccessTaken/Credential":
                            #region Credential Presented - Taken
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO024|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                            break;
                        #endregion
                        case "tns1:AccessControl/AccessGranted/Credential":
                            #region Credential Presented - Granted
                            //if there is an override on this reader
                            if (VirtualInputs[(UInt16)(20 + pointID)])
                            {
                                // The override is read from VirtualInputs at 20 + pointID: point 2
                                // checks index 22 and logs RO075 when set, otherwise RO001. A
                                // pointID of -1 reads index 19.
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO075|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                            }
                            else
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO001|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                            }
                            break;
                        #endregion
                        case "tns1:AccessControl/Denied/Credential":
                            #region Credential Presented - Denied
                            // Each listed denial reason maps to its own code; an unlisted Reason
                            // adds no line, and a missing Reason item throws.
                            switch (eventData["Reason"])
                            {
                                case "Unauthorized":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO003|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                                    break;
                                case "NotPermittedAtThisTime":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO005|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                                    break;
                                case "CredentialNotEnabled":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO026|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                                    break;
                                case "CredentialNotActive":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO028|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                                    break;
                                case "CredentialExpired":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO030|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                                    break;
                                case "AntiPassbackViolation":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO013|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                                    break;
                            }
                            break;
                        #endregion
                        case "tns1:AccessControl/Denied/Authentication/InvalidPIN":
                            #region PIN Not Accepted
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO040|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                            break;
                        #endregion
                        case "tns1:AccessControl/Denied/CredentialNotFound/Card":
                            #region Credential Not Found
                            // With a resolved credential the line is RO009 with creds; otherwise
                            // RO017 with card, which may still hold a card from an earlier node in
                            // the batch.
                            if (creds != string.Empty)
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO009|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{creds}");
                            }
                            else
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO017|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{card}");
                            }
                            break;
                        #endregion
                        case "tns1:AccessControl/Denied/Anonymous":
                            #region Anonymous
                            // Anonymous events have no credential, so the value field is a literal
                            // 0.
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO017|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            break;
                        #endregion
                        case "tns1:AccessControl/AccessTaken/Anonymous":
                            #region Door Not Forced
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO013|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            break;
                        #endregion
                        case "tns1:AccessControl/AccessNotTaken/Anonymous":
                            #region AccessNotTakenAnonymous
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO014|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            break;
                        #endregion
                        // The Axis-specific and plain door topics share handling. A node without a
                        // State item adds nothing, and any State other than Open reports IO011.
                        case "tns1:Door/tnsaxis:State/DoorPhysicalState":
                        case "tns1:Door/State/DoorPhysicalState":
                            #region Door Sensor
                            if (eventData.ContainsKey("State"))
                            {
                                if (eventData["State"] == "Open")
                                {
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO012|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                                }
                                else
                                {
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO011|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                                }
                            }
                            break;
                        #endregion
                        case "tns1:Door/tnsaxis:State/DoorAlarm":
                        case "tns1:Door/State/DoorAlarm":
                            #region Forced Open
                            if (eventData.ContainsKey("State"))
                            {
                                // DoorForcedOpen gives IO009 and DoorOpenTooLong IO008; other
                                // alarm states add no line.
                                if (eventData["State"] == "DoorForcedOpen")
                                {
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO009|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                                }

                                //Duration Exceeded Alarm
                                if (eventData["State"] == "DoorOpenTooLong")
                                {
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO008|{eventDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                                }
                            }
                            break;
                        #endregion
                        case "tns1:Door/tnsaxis:State/DoorMode":
                        case "tns1:Door/State/DoorMode":
                            #region Door State
                            if (eventData.ContainsKey("State"))
                            {
                                // Door mode lines use the DOOR kind rather than READER; states not
                                // listed add nothing.
                                switch (eventData["State"])
                                {
                                    case "Locked":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO003|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                    case "Unlocked":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO004|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                    case "Accessed":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO006|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                    case "Blocked":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"RI010|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                    case "LockedDown":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO007|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                    case "LockedOpen":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO008|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                    case "DoubleLocked":
                                        eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO009|{eventDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                        break;
                                }
                            }
                            break;
                            #endregion
                    }
                }

                // Raised once for the whole batch, and only if at least one node produced a line.
                if (eventMessage.results.Count > 0)
                    EventAvailable(this, new ISMessageArgs() { message = eventMessage });

                // Example: stored 09:00 and an event at 10:00 store 10:00. If the stored date is
                // more than an hour ahead of now, any event not in the future replaces it, even an
                // older one, including the MinValue of an empty batch.
                var evtDate = eventUtcTime.ToUniversalTime();
                //only update when within an hour of the current time so that
                //we dont get stuck in the future with old data
                if (evtDate < DateTime.UtcNow.AddHours(1))
                {
                    //only update this if later than previous event date
                    //if needed, clear outdated data, assumes events are sequential in time
                    if (evtDate > _lastEventDate || _lastEventDate > DateTime.UtcNow.AddHours(1))
                    {
                        _lastEventDate = eventUtcTime;
                        // Written to the ini file in round-trip "o" format, with EventDate as the
                        // section and the serial number as the key.
                        _iniFile.IniWriteValue("EventDate", SerialNumber, _lastEventDate.ToUniversalTime().ToString("o"));
                    }
                }

                #endregion
            }
            catch (Exception ex)
            {
                // Nothing is rethrown; the collected lines of this batch are dropped.
                Logger.Instance.LogException(ISLoggingLevel.WARN, ex);
            }
        }
        //This is the secondary interrogator
        protected override void GetAuditTrail(DateTime startDate)
        {
            // Pulls the device event log from one second after startDate up to now, converts it
            // into event lines in time order, advances the stored event date past the last event,
            // then raises all lines in one message. An exception in the mapping loop is logged,
            // drops every line and leaves the stored date unchanged. The elapsed time is logged
            // either way.
            bool eventsRemaining = false;
            int pointID = -1;
            long lastRowID = 0;
            string reasonCode = string.Empty;
            Dictionary<string, EventLoggerService.FetchedEventKeyValue> eventData = new Dictionary<string, EventLoggerService.FetchedEventKeyValue>();
            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            List<EventLoggerService.FetchedEvent> allEvents = new List<EventLoggerService.FetchedEvent>();

            ISMessage eventMessage = new ISMessage();

            eventMessage.ControllerID = _controllerID;
            eventMessage.CommandType = ISCommandType.Events;
            eventMessage.IPAddress = Address;
            eventMessage.PointType = ISPoint.None;

            string auditDate;

            try
            {
                //https://www.axis.com/partner_pages/vapix_library/#subjects/t10037682/section/t10004735/display?section=t10004735-t10036111
                do
                {
                    // Each page asks for at most MAX_EVENTS events after lastRowID, which starts
                    // at 0; the next page continues from the rowid of this page's last event, and
                    // an empty page sets it back to 0. Adding one second to startDate leaves out
                    // an event stamped exactly at startDate.
                    EventLoggerService.FetchedEvent[] events = _eventService.FetchEvents(startDate.ToUniversalTime().AddSeconds(1), DateTime.UtcNow, null, MAX_EVENTS, lastRowID, false, out eventsRemaining);
                    lastRowID = events.Length > 0 ? events[events.Length - 1].rowid : 0;
                    allEvents.AddRange(events);
                }
                while (eventsRemaining);

                // The sort decides which event comes last, and the last element's time is what the
                // stored date is advanced from below.
                allEvents.Sort(SortEventByDateTime);

                foreach (EventLoggerService.FetchedEvent eventlog in allEvents)
                {
                    eventData.Clear();
                    pointID = -1;

                    foreach (EventLoggerService.FetchedEventKeyValue eventKeyValue in eventlog.KeyValues)
                    {
                        // Pairs are stored whole by Key; a repeated key throws and ends the call.
                        eventData.Add(eventKeyValue.Key, eventKeyValue);
                    }

                    // The topic is rebuilt from topic0 to topic3 joined with slashes and without
                    // namespace prefixes: Device, IO and Port give "Device/IO/Port". Absent parts
                    // are skipped.
                    string topic = (eventData.ContainsKey("topic0") ? eventData["topic0"].Value : string.Empty) + (eventData.ContainsKey("topic1") ? "/" + eventData["topic1"].Value : string.Empty) +
                                   (eventData.ContainsKey("topic2") ? "/" + eventData["topic2"].Value : string.Empty) + (eventData.ContainsKey("topic3") ? "/" + eventData["topic3"].Value : string.Empty);

                    if (eventData.ContainsKey("DoorToken"))
                    {
                        string doorToken = eventData["DoorToken"].Value;
                        // Point IDs here come from TokenToID for every firmware version; pointID
                        // stays -1 without a door or access point token.
                        pointID = TokenToID(doorToken, TokenType.DoorToken);
                    }
                    else if (eventData.ContainsKey("AccessPointToken"))
                    {
                        string accessPointToken = eventData["AccessPointToken"].Value;
                        pointID = TokenToID(accessPointToken, TokenType.AccessPointToken);
                    }

                    //if this is a credential token and hasn't been cached yet
                    if (eventData.ContainsKey("CredentialToken") && string.IsNullOrEmpty(AxisManager.Instance.GetCredentialInfo(eventData["CredentialToken"].Value)))
                    {
                        lock (_credentialLockObject)
                        {
                            // Only fills the card number cache: the result is not used, and the
                            // lines below log the raw CredentialToken value.
                            GetCredentialInfo(eventData["CredentialToken"].Value);
                        }
                    }

                    // Without UseServerTime the controller's POSIX zone is applied; with it, the
                    // UTC time is converted to this machine's local time before formatting, which
                    // the realtime path does not do.
                    auditDate = !UseServerTime ? ISTimeZone.Instance.UtcToLocalPosix(_posixString, eventlog.UtcTime, DSTEnabled) : eventlog.UtcTime.ToLocalTime().ToString("MMM dd, yyyy  HH:mm:ss");

                    switch (topic)
                    {
                        case "Device/Casing/Open":
                            #region Door Open Close Event
                            reasonCode = eventData["Open"].Value == "0" ? "PO010" : "PO011";
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"{reasonCode}|{auditDate}|{_controllerID.ToString()}|IO|||");
                            break;
                        #endregion
                        case "Device/IO/Port":
                            #region IO Port Event
                            // Physical ports are reported as the device numbers them, without the
                            // plus one used for realtime lines.
                            if (eventData["port"].Value.ToString() != "-1")
                            {
                                reasonCode = eventData["state"].Value == "0" ? "IO001" : "IO002";
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"{reasonCode}|{auditDate}|{_controllerID.ToString()}|IO|{eventData["port"].Value}|{eventData["state"].Value}");
                            }
                            break;
                        #endregion
                        case "Device/IO/VirtualInput":
                            #region IO Virtual Input Event
                            if (eventData["port"].Value != "-1")
                            {
                                // ushort.Parse throws for negative or non-numeric values, which
                                // ends the call; -1 has been filtered out first.
                                var token = ushort.Parse(eventData["port"].Value);
                                VirtualInputs[token] = eventData["active"].Value.ToString() == "1";

                                // Virtual input changes are reported here with IO001/IO002 rather
                                // than the OO codes of the realtime path, and Initialized messages
                                // are not told apart.
                                reasonCode = eventData["active"].Value.ToString() == "0" ? "IO001" : "IO002";
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"{reasonCode}|{auditDate}|{_controllerID.ToString()}|IO|{eventData["port"].Value}|{eventData["active"].Value}");
                            }
                            break;
                        #endregion
                        //Reader
                        case "AccessControl/AccessNotTaken/Credential":
                            #region Credential Presented - Not Taken
                            // The credential cases read CredentialToken directly and throw when it
                            // is absent; only the PIN case checks first and skips the event.
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO022|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                            break;
                        #endregion
                        case "AccessControl/AccessTaken/Credential":
                            #region Credential Presented - Taken
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO024|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                            break;
                        #endregion
                        case "AccessControl/AccessGranted/Credential":
                            #region Credential Presented - Granted
                            //if there is an override on this reader
                            if (VirtualInputs[(UInt16)(20 + pointID)])
                            {
                                // Same override test as the realtime path, at index 20 + pointID;
                                // because events are sorted, virtual input events earlier in time
                                // have already updated VirtualInputs.
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO075|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                            }
                            else
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO001|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                            }
                            break;
                        #endregion
                        case "AccessControl/Denied/Credential":
                            #region Credential Presented - Denied
                            // Unlisted reasons add no line; a missing Reason item throws.
                            switch (eventData["Reason"].Value)
                            {
                                case "Unauthorized":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO003|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                                    break;
                                case "NotPermittedAtThisTime":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO005|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                                    break;
                                case "CredentialNotEnabled":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO026|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                                    break;
                                case "CredentialNotActive":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO028|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                                    break;
                                case "CredentialExpired":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO030|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                                    break;
                                case "AntiPassbackViolation":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO013|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                                    break;
                            }
                            break;
                        #endregion
                        case "AccessControl/Denied/Authentication/InvalidPIN":
                            #region PIN Not Accepted
                            if (!eventData.ContainsKey("CredentialToken"))
                                break;
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO040|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CredentialToken"].Value}");
                            break;
                        #endregion
                        case "AccessControl/Denied/CredentialNotFound":
                        case "AccessControl/Denied/CredentialNotFound/Card":
                            #region Credential Not Found
                            // Both CredentialNotFound topics need a CardNr item or the lookup
                            // throws. A non-empty CardNr gives RO009 with that number; an empty
                            // one gives RO017 with the Card item, which must then be present.
                            if (eventData["CardNr"].Value != string.Empty)
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO009|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["CardNr"].Value}");
                            }
                            else
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO017|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|{eventData["Card"].Value}");
                            }
                            break;
                        #endregion
                        case "AccessControl/Denied/Anonymous":
                            #region Anonymous
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"RO017|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            break;
                        #endregion
                        case "Door/State/DoorPhysicalState":
                            #region Door Sensor
                            // State is read without checking it exists; any value other than Open
                            // reports IO011.
                            if (eventData["State"].Value == "Open")
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO012|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            }
                            else
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO011|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            }
                            break;
                        #endregion
                        case "Door/State/DoorAlarm":
                            #region Forced Open
                            // DoorForcedOpen gives IO009, DoorOpenTooLong IO008, other states
                            // nothing; a missing State throws.
                            if (eventData["State"].Value == "DoorForcedOpen")
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO009|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            }

                            //Duration Exceeded Alarm
                            if (eventData["State"].Value == "DoorOpenTooLong")
                            {
                                eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO008|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            }
                            break;
                        #endregion
                        case "AccessControl/AccessTaken/Anonymous":
                            #region Door Not Forced
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO013|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            break;
                        #endregion
                        case "AccessControl/AccessNotTaken/Anonymous":
                            #region AccessNotTakenAnonymous
                            eventMessage.results.Add(Guid.NewGuid().ToString(), $"IO014|{auditDate}|{_controllerID.ToString()}|READER|{pointID.ToString()}|0");
                            break;
                        #endregion
                        case "Door/State/DoorMode":
                            #region Door Mode/State - replace Locked/Unlocked/Blocked
                            // Same state-to-code table as the realtime door mode case; states not
                            // listed add no line.
                            switch (eventData["State"].Value)
                            {
                                case "Locked":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO003|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                                case "Unlocked":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO004|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                                case "Accessed":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO006|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                                case "Blocked":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"RI010|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                                case "LockedDown":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO007|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                                case "LockedOpen":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO008|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                                case "DoubleLocked":
                                    eventMessage.results.Add(Guid.NewGuid().ToString(), $"OO009|{auditDate}|{_controllerID.ToString()}|DOOR|{pointID.ToString()}|0");
                                    break;
                            }
                            break;
                            #endregion
                    }
                }

                //Update Controller last receive dtate
                if (allEvents.Count > 0)
                {
                    // Relies on the sort above to place the latest event last.
                    var lastEventDate = allEvents[allEvents.Count - 1].UtcTime;
                    //add a second to the data so that not all events get downloaded every time there a request
                    var nextDownload = lastEventDate.AddSeconds(1);

                    //Only update last event date when its greater then current last, to avoid issue, in cases where clocks has been rolled back
                    if (_lastEventDate < nextDownload && _lastEventDate.ToUniversalTime() < DateTime.UtcNow)
                    {
                        // Example: a last event at 10:00:00 gives 10:00:01, stored only if the
                        // current value is earlier than that and not ahead of now. It is then
                        // written to the ini file in round-trip format under EventDate and the
                        // serial number.
                        _lastEventDate = nextDownload;

                        _iniFile.IniWriteValue("EventDate", SerialNumber, _lastEventDate.ToUniversalTime().ToString("o"));
                    }
                }

                if (eventMessage.results.Count > 0)
                {
                    // Raised after the date is stored; nothing is raised when no event matched a
                    // handled topic.
                    EventAvailable(this, new ISMessageArgs() { message = eventMessage });
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.WARN, $"Controller {_controllerID.ToString()}", "GetAuditTrail()", ex);
            }

            stopwatch.Stop();
            // Runs after the try block, so the elapsed time is logged even after an exception; the
            // timestamp uses this machine's local clock.
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFOMATION, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {Address} - GetAuditTrail() Elapsed Time:{stopwatch.ElapsedMilliseconds.ToString()}");
        }

        //Querys controller for info on the supplied credential token, used for audit data
        private string GetCredentialInfo(string credToken)
        {
            // Asks the controller for one credential and returns its CardNr value, or an empty
            // string when no matching credential or no CardNr item comes back. A non-empty result
            // is also stored in the AxisManager cache keyed by the token, which is how both
            // callers read it afterwards. Both callers hold _credentialLockObject around this
            // call.
            string cardNumber = string.Empty;

            // Firmware 1.50 and later use the current PACS service, older firmware the legacy one;
            // both branches run the same search on different types.
            if (MajorFirmware > 1 || (MajorFirmware == 1 && MinorFirmware >= 50))
            {
                // The response is searched for the exact token rather than taking its first entry.
                PACSAxisService.Credential[] credResult = _pacsAxisService.GetCredential(new string[] { credToken });

                if (credResult.Length > 0)
                {
                    int fetchCredIndx = 0;
                    bool foundCredToken = false;

                    for (fetchCredIndx = 0; fetchCredIndx < credResult.Length; fetchCredIndx++)
                    {
                        if (credResult[fetchCredIndx].token == credToken)
                        {
                            foundCredToken = true;
                            break;
                        }
                    }

                    if (foundCredToken)
                    {
                        // Only the first IdData named CardNr is used.
                        foreach (PACSAxisService.IdData item in credResult[fetchCredIndx].IdData)
                        {
                            if (item.Name == "CardNr")
                            {
                                cardNumber = item.Value;
                                break;
                            }
                        }

                        // Empty card numbers are not cached, so an unresolved token is queried
                        // again on every event that carries it.
                        if (cardNumber != string.Empty)
                        {
                            AxisManager.Instance.AddCredentialInfo(credToken, cardNumber);
                        }
                    }
                }
            }
            else
            {
                // Legacy branch: the same steps against the legacy service types.
                PACSServiceLegacy.Credential[] credResult = _pacsServiceLegacy.GetCredential(new string[] { credToken });

                if (credResult.Length > 0)
                {
                    int fetchCredIndx = 0;
                    bool foundCredToken = false;

                    for (fetchCredIndx = 0; fetchCredIndx < credResult.Length; fetchCredIndx++)
                    {
                        if (credResult[fetchCredIndx].token == credToken)
                        {
                            foundCredToken = true;
                            break;
                        }
                    }

                    if (foundCredToken)
                    {
                        foreach (PACSServiceLegacy.IdData item in credResult[fetchCredIndx].IdData)
                        {
                            if (item.Name == "CardNr")
                            {
                                cardNumber = item.Value;
                                break;
                            }
                        }

                        if (cardNumber != string.Empty)
                        {
                            AxisManager.Instance.AddCredentialInfo(credToken, cardNumber);
                        }
                    }
                }
            }

            // Empty when nothing was found; ParseRealtimeEvents then falls back to the token, and
            // GetAuditTrail ignores the value.
            return cardNumber;
        }

        #endregion
    }
}
