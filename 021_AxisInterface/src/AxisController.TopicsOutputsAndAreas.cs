/*
 * Maps door event codes to the topic and message filters that a trigger-and-macro service accepts,
 * in a current and a legacy form, and keeps a controller's areas on the device in step with a
 * given list of names. It decides when the normal and priority command queues are due for
 * processing, from connection, readiness and heartbeat state guarded by locks. Outputs and virtual
 * inputs are switched through HTTP CGI requests. Status changes go back to the server as
 * pipe-delimited strings raised through EventAvailable. Each such string is stamped with server
 * local time or with the controller's POSIX time zone.
 */
using AxisInterface.PACSAxisService;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;

namespace AxisInterface
{
    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Chooses the trigger or the restore event code by isStart and maps it to a door filter.
        /// IO008 and IO009 match the DoorAlarm topic with states DoorOpenTooLong and
        /// DoorForcedOpen, and IO011 and IO012 match DoorPhysicalState with Closed and Open. Any
        /// other code leaves trigger null, so callers must check it. The message filter requires
        /// both the door's token and the state, so an event on another door does not match.
        /// </summary>
        private void GenerateTopic(AxisTriggerAndMacro a, bool isStart, out TriggerAndMacroActionService.FilterType trigger)
        {
            trigger = null;
            string code = isStart ? a.EventCodeTrigger : a.EventCodeRestore;

            switch (code)
            {
                case "IO008":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorAlarm", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToToken(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"DoorOpenTooLong\"])");
                        break;
                    }
                case "IO009":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorAlarm", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToToken(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"DoorForcedOpen\"])");
                        break;
                    }
                case "IO011":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorPhysicalState", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToToken(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"Closed\"])");
                        break;
                    }

                case "IO012":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorPhysicalState", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToToken(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"Open\"])");
                        break;
                    }
            }

        }

        /// <summary>
        /// Builds the same four filters as GenerateTopic, but the door token comes from
        /// PointIDToTokenLegacy, so the filter matches tokens in the legacy service's format.
        /// Unknown codes also leave trigger null here.
        /// </summary>
        private void GenerateTopicLegacy(AxisTriggerAndMacro a, bool isStart, out TriggerAndMacroActionService.FilterType trigger)
        {
            trigger = null;
            string code = isStart ? a.EventCodeTrigger : a.EventCodeRestore;

            switch (code)
            {
                case "IO008":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorAlarm", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToTokenLegacy(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"DoorOpenTooLong\"])");
                        break;
                    }
                case "IO009":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorAlarm", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToTokenLegacy(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"DoorForcedOpen\"])");
                        break;
                    }
                case "IO011":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorPhysicalState", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToTokenLegacy(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"Closed\"])");
                        break;
                    }

                case "IO012":
                    {
                        trigger = FormatTopicExpression("tns1:Door/State/DoorPhysicalState", $"boolean(//SimpleItem[@Name=\"DoorToken\" and @Value=\"{PointIDToTokenLegacy(a.Door, TokenType.Door, TokenType.Door)}\"]) and boolean(//SimpleItem[@Name=\"State\" and @Value=\"Open\"])");
                        break;
                    }
            }

        }

        /// <summary>
        /// Wraps one or two XML elements in a FilterType: the topic element always comes first, and
        /// the message element is added only when messageFilter has visible text. For example,
        /// FormatTopicExpression("tns1:Door/State/DoorAlarm") yields an Any array of length 1.
        /// </summary>
        private static TriggerAndMacroActionService.FilterType FormatTopicExpression(string topicFilter, string messageFilter = null)
        {
            List<XmlElement> elements = new List<XmlElement>();

            elements.Add(ToXml(TOPIC_XML, topicFilter));

            if (!string.IsNullOrWhiteSpace(messageFilter))
            {
                elements.Add(ToXml(MESSAGE_XML, messageFilter));
            }

            return new TriggerAndMacroActionService.FilterType
            {
                Any = elements.ToArray()
            };
        }

        /// <summary>
        /// Puts data into the template with string.Format and prefixes DocumentHeader so the
        /// fragment parses as a complete document. LoadXml throws XmlException if the result is not
        /// well-formed. Only the root element is returned, still owned by its XmlDocument.
        /// </summary>
        private static XmlElement ToXml(string xml, string data)
        {
            var document = DocumentHeader + string.Format(xml, data);

            var xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(document);
            return xmlDoc.DocumentElement;
        }

        /// <summary>
        /// Returns true only when no run is in progress and one of two things holds: commands are
        /// queued while the controller is connected and ready, or the heartbeat interval has passed
        /// since the last system time request and no date request is pending. For example, with an
        /// interval of 30 seconds and a last request at 10:00:00, the heartbeat branch becomes true
        /// after 10:00:30.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            bool hasMessages = false;

            // The two locks are taken in this order, _systemTimeObject then _commandListLock. Any
            // other code that holds both has to use the same order, or two threads can deadlock.
            lock (_systemTimeObject)
            {
                lock (_commandListLock)
                {
                    hasMessages = !ProcessingQueue && ((_commandQueue.Count > 0 && _connected && _readyForCommands) || (_lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < DateTime.Now && !_dateRequested));
                }
            }
            return hasMessages;
        }

        /// <summary>
        /// Unlike NeedsProcessQueue, this only needs a connection, not _readyForCommands. Priority
        /// commands can therefore go out before the controller reports itself ready.
        /// </summary>
        internal bool NeedsProcessPriorityQueue()
        {
            bool needsProccess = false;
            lock (_priorityCommandQueueLock)
            {
                needsProccess = !ProcessingPriorityQueue && _priorityCommandQueue.Count > 0 && _connected;
            }

            return needsProccess;
        }

        /// <summary>
        /// Acts only while _connected is true, so repeated calls raise a single offline message
        /// until the controller reconnects. If an exception is thrown before _connected is cleared,
        /// the next call tries again.
        /// </summary>
        private void ControllerOffline()
        {
            try
            {
                if (_connected)
                {
                    ISMessage isMessage = new ISMessage();

                    isMessage.ControllerID = _controllerID;
                    isMessage.CommandType = ISCommandType.REPLY_GENERIC_CONTROLLER;
                    isMessage.IPAddress = Address;
                    isMessage.PointType = ISPoint.INVALID;
                    //find out offline time and generate a reply so the acs server can update their database
                    string currentTime = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

                    // The reply reads PO003|time|controllerID|CONTROLLER followed by three empty
                    // fields, keyed by a fresh GUID so that each entry in results is unique.
                    isMessage.results.Add(Guid.NewGuid().ToString(), "PO003|" + currentTime + "|" + _controllerID.ToString() + "|CONTROLLER|||");

                    // Setting _lastSystemTimeRequest to now keeps the heartbeat branch of
                    // NeedsProcessQueue false for one full interval after going offline. Clearing
                    // _readyForCommands stops the command queue from being processed.
                    _missedHeartbeat = 0;
                    _lastSystemTimeRequest = DateTime.Now;
                    _connected = false;
                    _readyForCommands = false;

                    // Queued commands are dropped under the same lock that NeedsProcessQueue
                    // reads, so a check can never see a half-cleared queue.
                    lock (_commandListLock)
                    {
                        _commandQueue.Clear();
                    }


                    // The offline event is raised before _endpoint is cleared, so handlers that
                    // run synchronously still see the old endpoint.
                    EventAvailable(this, new ISMessageArgs() { message = isMessage });

                    _endpoint = null;

                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRAFFIC, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - {Address} - ControllerOffline() : Controller {ControllerID}");
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR_ALL, "Controller " + base.ControllerID.ToString() + " - Address " + Address, "ControllerOffline()", ex);
            }

        }

        /// <summary>
        /// Activates or deactivates a virtual input port over HTTP or HTTPS, depending on SSL.
        /// Nothing is reported back to the server, and any failure, including a non-success status
        /// that makes GetResponse throw, is only logged.
        /// </summary>
        private void SetVirtualRelay(UInt16 relayNum, bool active)
        {
            try
            {
                string requestURI = string.Empty;

                if (SSL)
                {
                    requestURI = active ? string.Format("https://{0}:{1}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port={2}", Address, Port, relayNum)
                                                : string.Format("https://{0}:{1}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port={2}", Address, Port, relayNum);
                }
                else
                {
                    requestURI = active ? string.Format("http://{0}:{1}/axis-cgi/virtualinput/activate.cgi?schemaversion=1&port={2}", Address, Port, relayNum)
                                                : string.Format("http://{0}:{1}/axis-cgi/virtualinput/deactivate.cgi?schemaversion=1&port={2}", Address, Port, relayNum);
                }

                var webRequest = (HttpWebRequest)WebRequest.Create(requestURI);
                // Both the connect and the read/write timeouts are five seconds, so one
                // unreachable device blocks the calling thread for about that long before the
                // exception is logged.
                webRequest.Timeout = 5000;
                webRequest.ReadWriteTimeout = 5000;
                webRequest.Credentials = new NetworkCredential(Username, _securePassword);
                webRequest.ServicePoint.BindIPEndPointDelegate = BindIPEndpointCallback;
                // A zero lease timeout together with KeepAlive false closes the connection after
                // each request, so the next call opens a new one through BindIPEndpointCallback.
                webRequest.ServicePoint.ConnectionLeaseTimeout = 0;
                webRequest.KeepAlive = false;

                using (HttpWebResponse response = (HttpWebResponse)webRequest.GetResponse())
                {
                    using (Stream stream = response.GetResponseStream())
                    {
                        using (StreamReader reader = new StreamReader(stream))
                        {
                            // The response body is read to the end and thrown away. Reading it
                            // completes the request, and the content is not used.
                            string json = reader.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR_ALL, ex);
            }
        }

        /// <summary>
        /// Drives a physical I/O port with port.cgi, sending action port:/ for active and port:\
        /// for inactive. For example, port 1 set active produces the query action=1:/.
        /// </summary>
        private void SetOutputState(UInt16 port, bool isActive)
        {
            try
            {
                // OO002 reports an active output and OO001 an inactive one.
                string message = isActive ? "OO002" : "OO001";
                string requestURI = string.Empty;

                string currentTime = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

                // The status string is built, with its timestamp, before the request is sent. For
                // port 1 active it reads OO002|time|ControllerID|IO|1|True, because the bool is
                // formatted by its ToString.
                string data = string.Format("{0}|{1}|{2}|IO|{3}|{4}", message, currentTime, ControllerID, port, isActive);

                if (SSL)
                {
                    requestURI = isActive ? string.Format("https://{0}:{1}/axis-cgi/io/port.cgi?action={2}:/", Address, Port, port)
                                                : string.Format("https://{0}:{1}/axis-cgi/io/port.cgi?action={2}:\\", Address, Port, port);
                }
                else
                {
                    requestURI = isActive ? string.Format("http://{0}:{1}/axis-cgi/io/port.cgi?action={2}:/", Address, Port, port)
                                                : string.Format("http://{0}:{1}/axis-cgi/io/port.cgi?action={2}:\\", Address, Port, port);
                }

                var webRequest = (HttpWebRequest)WebRequest.Create(requestURI);
                webRequest.Timeout = 5000;
                webRequest.ReadWriteTimeout = 5000;
                webRequest.Credentials = new NetworkCredential(Username, _securePassword);
                webRequest.ServicePoint.BindIPEndPointDelegate = BindIPEndpointCallback;
                webRequest.ServicePoint.ConnectionLeaseTimeout = 0;
                webRequest.KeepAlive = false;

                using (HttpWebResponse response = (HttpWebResponse)webRequest.GetResponse())
                {
                    using (Stream stream = response.GetResponseStream())
                    {
                        using (StreamReader reader = new StreamReader(stream))
                        {
                            string json = reader.ReadToEnd();
                        }
                    }
                }

                // The point status event is reached only when the HTTP request has succeeded,
                // since any exception jumps to the catch block and skips it. A failed switch is
                // therefore logged and never reported.
                ISMessage isMessage = new ISMessage();

                isMessage.ControllerID = ControllerID;
                isMessage.CommandType = ISCommandType.REPLY_GENERIC_POINT_STATUS;
                isMessage.IPAddress = Address;
                isMessage.PointType = ISPoint.INVALID;
                isMessage.results.Add(Guid.NewGuid().ToString(), data);

                EventAvailable(this, new ISMessageArgs() { message = isMessage });
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR_ALL, ex);
            }
        }

        /// <summary>
        /// Compares two profiles by name, token, description, schedules and ID factors with ordinal
        /// string equality. It returns false when exactly one of them is null.
        /// </summary>
        private bool CheckAuthEqual(AuthenticationProfile p1, AuthenticationProfile p2)
        {
            if ((p1 == null && p2 != null) || (p1 != null && p2 == null))
                return false;

            if (!string.Equals(p1.Name, p2.Name))
                return false;

            if (!string.Equals(p1.token, p2.token))
                return false;

            if (!string.Equals(p1.Description, p2.Description))
                return false;

            // Null arrays are replaced with empty ones on the caller's objects, so the profiles
            // passed in are changed even when the method returns false.
            if (p1.Schedule == null)
                p1.Schedule = new string[] { };

            if (p2.Schedule == null)
                p2.Schedule = new string[] { };

            if (p1.IdFactor == null)
                p1.IdFactor = new IdFactor[] { };

            if (p2.IdFactor == null)
                p2.IdFactor = new IdFactor[] { };

            if (p1.Schedule.Length != p2.Schedule.Length)
                return false;

            if (p1.IdFactor.Length != p2.IdFactor.Length)
                return false;

            // Schedules are checked by membership, so order does not matter. ["a","b"] and
            // ["b","a"] compare as equal.
            foreach (var s in p1.Schedule)
            {
                //if linq
                if (!p2.Schedule.Any((tempS) => { return tempS == s; }))
                    return false;
            }

            // ID factors are compared position by position, so the same factors in a different
            // order make the profiles unequal.
            for (int i = 0; i < p1.IdFactor.Length; i++)
            {
                var f1 = p1.IdFactor[i];
                var f2 = p2.IdFactor[i];

                if (f1.IdDataName != f2.IdDataName || f1.IdMatchOperatorName != f2.IdMatchOperatorName || f1.OperatorValue != f2.OperatorValue)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Applies the same rules as the overload above to the legacy profile types, including
        /// replacing null Schedule and IdFactor arrays on the arguments.
        /// </summary>
        private bool CheckAuthEqual(PACSServiceLegacy.AuthenticationProfile p1, PACSServiceLegacy.AuthenticationProfile p2)
        {
            if ((p1 == null && p2 != null) || (p1 != null && p2 == null))
                return false;

            if (!string.Equals(p1.Name, p2.Name))
                return false;

            if (!string.Equals(p1.token, p2.token))
                return false;

            if (!string.Equals(p1.Description, p2.Description))
                return false;

            if (p1.Schedule == null)
                p1.Schedule = new string[] { };

            if (p2.Schedule == null)
                p2.Schedule = new string[] { };

            if (p1.IdFactor == null)
                p1.IdFactor = new PACSServiceLegacy.IdFactor[] { };

            if (p2.IdFactor == null)
                p2.IdFactor = new PACSServiceLegacy.IdFactor[] { };

            if (p1.Schedule.Length != p2.Schedule.Length)
                return false;

            if (p1.IdFactor.Length != p2.IdFactor.Length)
                return false;

            foreach (var s in p1.Schedule)
            {
                //if linq
                if (!p2.Schedule.Any((tempS) => { return tempS == s; }))
                    return false;
            }

            for (int i = 0; i < p1.IdFactor.Length; i++)
            {
                var f1 = p1.IdFactor[i];
                var f2 = p2.IdFactor[i];

                if (f1.IdDataName != f2.IdDataName || f1.IdMatchOperatorName != f2.IdMatchOperatorName || f1.OperatorValue != f2.OperatorValue)
                    return false;
            }

            return true;
        }


        private string GetCredentialStats()
        {
            string dataString = string.Empty;

            try
            {
                // Statistics are requested only on firmware 1.40 or later. On older firmware, or
                // on any exception, the method returns an empty string.
                if (MajorFirmware >= 1)
                {
                    if (MajorFirmware > 1 || MinorFirmware >= 40)
                    {
                        CredentialStatistics stats = _pacsAxisService.GetCredentialStatistics();
                        string currentDate = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

                        // The result has the form SE100|date|ControllerID|credential
                        // count|disabled count, followed by two empty fields.
                        dataString = string.Format("SE100|{0}|{1}|{2}|{3}||", currentDate, ControllerID, stats.NumberOfCredentials, stats.NumberOfDisabledCredentials);
                    }
                }
            }
            catch { }

            return dataString;

        }

        /// <summary>
        /// Works like GetCredentialStats against the legacy service, with the same firmware check.
        /// For example, firmware 1.39 returns an empty string and 2.0 makes the request. Any
        /// exception also returns an empty string.
        /// </summary>
        private string GetCredentialStatsLegacy()
        {
            string dataString = string.Empty;

            try
            {
                if (MajorFirmware >= 1)
                {
                    if (MajorFirmware > 1 || MinorFirmware >= 40)
                    {
                        PACSAxisServiceLegacy.CredentialStatistics stats = _pacsAxisServiceLegacy.GetCredentialStatistics();
                        string currentDate = UseServerTime ? DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") : ISTimeZone.Instance.UtcToLocalPosix(_posixString, DateTime.UtcNow, DSTEnabled);

                        dataString = string.Format("SE100|{0}|{1}|{2}|{3}||", currentDate, ControllerID, stats.NumberOfCredentials, stats.NumberOfDisabledCredentials);
                    }
                }
            }
            catch { }

            return dataString;
        }

        /// <summary>
        /// Makes the device's areas match areaNames, using each name as both token and name. Areas
        /// whose token is not in the list are removed and missing names are created. Example: the
        /// device has A and B and the list is [B, C]; A is removed, C is created, and the caller's
        /// list is left as [C].
        /// </summary>
        private void CreateAreas(List<string> areaNames)
        {
            List<Area> areas = new List<Area>();
            string nextToken = null;
            List<string> removedAreaTokens = new List<string>();
            List<Area> createdAreaStructs = new List<Area>();

            try
            {
                //load all existing area names
                do
                {
                    Area[] areapage;
                    // Fetches up to 200 areas per call and passes back the returned token until it
                    // is null, which collects every page.
                    nextToken = _pacsAxisService.GetAreaList(200, nextToken, out areapage);
                    areas.AddRange(areapage);
                } while (nextToken != null);

                //remove existing areas if they dont exist in our access control areas list
                // if the area already exists remove it from our areaName list because we dont want to create it

                foreach (var area in areas)
                {
                    if (areaNames.Any((t) => { return t == area.token; }))
                    {
                        // Removing the matched name from the caller's list leaves only the names
                        // still to create. The caller's list is changed by this.
                        areaNames.Remove(area.token);
                    }
                    else
                    {
                        removedAreaTokens.Add(area.token);
                    }
                }

                //remove areas
                if (removedAreaTokens.Count > 0)
                {
                    // Removal happens before creation. If SetArea then fails, the exception is
                    // swallowed, and the device may be left with areas removed but no new ones
                    // added.
                    _pacsAxisService.RemoveArea(removedAreaTokens.ToArray());
                }

                //create all areas
                foreach (var area in areaNames)
                {
                    var tempArea = new Area();
                    tempArea.Name = area;
                    tempArea.token = area;
                    createdAreaStructs.Add(tempArea);
                }

                //create areas if there is any to create
                if (createdAreaStructs.Count > 0)
                {
                    _pacsAxisService.SetArea(createdAreaStructs.ToArray());
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Creates an area whose name and token are both AREA_ followed by the number, for example
        /// AREA_5 for 5. It does this only when looking the token up returns nothing, so calling it
        /// twice does not add a duplicate. Errors are swallowed.
        /// </summary>
        private void AddSingleArea(UInt16 areaNum)
        {
            try
            {
                string areaName = string.Format("AREA_{0}", areaNum);

                if (_pacsAxisService.GetArea(new string[] { areaName }).Length == 0)
                {
                    Area area = new Area();
                    area.token = areaName;
                    area.Name = areaName;
                    _pacsAxisService.SetArea(new Area[] { area });
                }

            }
            catch
            { }
        }
    }
}
