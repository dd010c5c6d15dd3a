/*
 * Drives one network I/O controller over HTTP CGI requests, two SOAP service clients and a
 * realtime event parser, turning what the device reports into ISMessage results raised through
 * EventAvailable. ProcessQueues does the work on each call. It sends a date request as a heartbeat
 * every SYTEM_HEARTBEAT_INTERVAL seconds, reports the controller offline after repeated misses,
 * and otherwise dequeues one command and hands it to the time sync, port, relay or action-rule
 * code. A successful heartbeat marks the controller online and restarts the realtime connection
 * when one is pending. Heartbeat timing, the command queue and parser start and stop each take
 * their own lock.
 */
using AxisInterface.AxisGPIOService;
using AxisInterface.TriggerAndMacroActionService;
using AxisMediaParserLib;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Xml.Serialization;
using IS2000Common.BaseClass;
using IS2000Common;
using IS2000Common.Enums;
using System.Diagnostics;
using System.Security;
using System.Web;
using System.Net;

namespace AxisInterface
{
    partial class A9188Controller : WebController
    {
        internal static readonly int MAX_SERVICE_TIME_MINUTES = 3;
        /// <summary>
        /// XML declaration that ToXml puts in front of each filled-in template before parsing it.
        /// </summary>
        private static readonly string DocumentHeader = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>";
        private static readonly string VAPIX_IO = "/vapix/services";
        internal static readonly string AXIS_INI_FILE = "axis2000.ini";
        /// <summary>
        /// Seconds that must pass after the last date request finished before ProcessQueues and
        /// NeedsProcessQueue treat the next heartbeat as due.
        /// </summary>
        internal static readonly int SYTEM_HEARTBEAT_INTERVAL = 10;
        /// <summary>
        /// The offline test is strictly greater than, so the controller is reported offline on the
        /// third missed heartbeat in a row, not the second.
        /// </summary>
        internal static readonly int MAX_MISSED_HEARTBEATS = 2;
        /// <summary>
        /// Topic filter template. {0} is replaced by a topic such as tns1:Device/tnsaxis:IO/Port,
        /// and the namespace prefixes such topics use are already declared on the element.
        /// </summary>
        private const string TOPIC_XML = "<wsnt:TopicExpression xmlns:tns1=\"http://www.onvif.org/ver10/topics\" xmlns:tnsaxis=\"http://www.axis.com/2009/event/topics\" xmlns:wsnt=\"http://docs.oasis-open.org/wsn/b-2\" Dialect=\"http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet\">{0}</wsnt:TopicExpression>";
        /// <summary>
        /// Message content filter template. {0} receives a boolean expression over SimpleItem name
        /// and value pairs, built in GenerateTopic.
        /// </summary>
        private const string MESSAGE_XML = "<wsnt:MessageContent xmlns:wsnt=\"http://docs.oasis-open.org/wsn/b-2\" Dialect=\"http://www.onvif.org/ver10/tev/messageContentFilter/ItemFilter\">{0}</wsnt:MessageContent>";
        /// <summary>
        /// Raised with one ISMessage per batch: realtime events, controller time, online and
        /// offline changes, and time zone sync failures.
        /// </summary>
        internal event ISEventHandler EventAvailable;
        /// <summary>
        /// Static, so every controller instance shares it. The last event date is kept in its
        /// EventDate section, keyed by each controller's Address.
        /// </summary>
        private static ISINIFile _iniFile;

        /// <summary>
        /// Serializes StartRealtimePolling and StopRealtimePolling so that a connect and a
        /// disconnect of the event parser never interleave.
        /// </summary>
        private readonly object _realtimeEventParserObject = new object();
        /// <summary>
        /// Guards _dateRequested and _lastSystemTimeRequest, which ProcessQueues, GetSystemDateTime
        /// and NeedsProcessQueue read and write together.
        /// </summary>
        private readonly object _systemTimeObject = new object();
        /// <summary>
        /// Set when credentials change or the controller comes back online. The next successful
        /// heartbeat in GetSystemDateTime restarts realtime polling, and only a completed Start in
        /// StartRealtimePolling clears it.
        /// </summary>
        private bool _reconnectRealtime = false;
        /// <summary>
        /// Keeps a second caller from beginning a connect while one is still in progress.
        /// </summary>
        private bool _attemptingRealtimeConnect = false;
        /// <summary>
        /// True from when ProcessQueues claims a heartbeat until the finally block of
        /// GetSystemDateTime, so at most one date request is outstanding.
        /// </summary>
        private bool _dateRequested = false;
        /// <summary>
        /// NeedsProcessQueue reports queued commands only while this is true. It is set after a
        /// realtime restart and cleared on offline or when a connect throws.
        /// </summary>
        private bool _readyForCommands = false;

        /// <summary>
        /// Read from the ini file on the first connect, then overwritten with the time of the last
        /// notification in each parsed batch.
        /// </summary>
        private DateTime _lastEventDate = DateTime.MinValue;
        private DateTime _lastSystemTimeRequest = DateTime.MinValue;
        internal SecureString _securePassword = new SecureString();
        /// <summary>
        /// Receives the third out value of _eventParser.Connect and is reset to null before each
        /// connect.
        /// </summary>
        private object buffer = null;
        /// <summary>
        /// This field and _numStreams receive the first two out values of _eventParser.Connect.
        /// </summary>
        private int _cookieID = 0;
        private int _numStreams = 0;
        /// <summary>
        /// Consecutive heartbeat failures. An empty reply or an exception adds one; a successful
        /// heartbeat or sending the offline message resets it.
        /// </summary>
        private int _missedHeartbeat = 0;

        internal bool Connected { get; set; }
        internal bool SSL { get; set; }
        internal SecureString SecurePassword { get; set; }

        private int StreamPort { get; set; }
        private string _password;
        /// <summary>
        /// Setting the password pushes it to the event parser and both SOAP clients, rebuilds the
        /// secure copy, and drops the realtime connection so that it is reopened with the new
        /// value.
        /// </summary>
        public override string Password
        {
            protected get { return _password; }
            set
            {
                _password = value;
                _eventParser.MediaPassword = _password;
                _gpio.ClientCredentials.HttpDigest.ClientCredential.Password = _password;
                _triggerAndMacroActionService.ClientCredentials.HttpDigest.ClientCredential.Password = _password;

                // Cleared first so the secure copy holds only the new password, not old characters
                // followed by new ones.
                _securePassword.Clear();

                foreach (char c in _password)
                {
                    _securePassword.AppendChar(c);
                }

                try
                {
                    // Restarting is left to GetSystemDateTime, which sees _reconnectRealtime and
                    // calls Stop then Start once the controller answers a heartbeat.
                    StopRealtimePolling();
                    _reconnectRealtime = true;
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + Address, "Username", ex);
                }

            }
        }
        private string _userName;
        /// <summary>
        /// Works the same way as the Password setter. The name goes to the parser and both SOAP
        /// clients, and realtime polling is stopped and flagged for reconnect.
        /// </summary>
        public override string Username
        {
            protected get { return _userName; }
            set
            {
                _userName = value;
                _eventParser.MediaUsername = _userName;
                _gpio.ClientCredentials.HttpDigest.ClientCredential.UserName = _userName;
                _triggerAndMacroActionService.ClientCredentials.HttpDigest.ClientCredential.UserName = _userName;
                try
                {
                    StopRealtimePolling();
                    _reconnectRealtime = true;
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + Address, "Username", ex);
                }
            }
        }
        /// <summary>
        /// Last POSIX time zone string produced during a SetSystemDateTime call.
        /// </summary>
        private string _posixString;
        /// <summary>
        /// Source of realtime metadata. Its Status decides whether StartRealtimePolling may connect
        /// and whether StopRealtimePolling has anything to disconnect.
        /// </summary>
        private AxisMediaParserLib.AxisMediaParser _eventParser;
        private AxisMediaParserLib.AxisMediaParser EventParser { get; set; }
        /// <summary>
        /// SOAP client that ChangeIOType and ChangeRelayState use to push port settings with digest
        /// credentials.
        /// </summary>
        private AxisInterface.AxisGPIOService.AxisGPIOPortClient _gpio;

        /// <summary>
        /// SOAP client for the device's action rules and action configurations, used by
        /// AddTriggerAndMacro and ClearTriggerAndMacro.
        /// </summary>
        private AxisInterface.TriggerAndMacroActionService.ActionClient _triggerAndMacroActionService;

        #region Event Handling
        /// <summary>
        /// Only logs the parser's error code in hex, so 255 is written as 0xFF. It does not change
        /// connection state, and a failure while logging is swallowed.
        /// </summary>
        private void RealtimeEventOnError(int errorCode)
        {
            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Warning, string.Format("{0} - RealtimeEventOnError - Code 0x{1:X}", Address, errorCode));
            }
            catch { } //probably shutting down

        }

        /// <summary>
        /// Entry point for realtime metadata. It parses the XML, declares the prefixes that the
        /// XPath queries here and in ParseRealtimeEvents rely on, and passes every
        /// NotificationMessage on as one batch. Only metadata is used; the cookie, sample and time
        /// arguments are ignored.
        /// </summary>
        private void RealtimeEventCallback(int cookieID, int sampleType, int sampleFlags, ulong startTime, ulong stopTime, string metadata)
        {
            try
            {
                XDocument doc = XDocument.Parse(metadata);

                XmlNamespaceManager nsMgr = new XmlNamespaceManager(new NameTable());
                nsMgr.AddNamespace("tt", @"http://www.onvif.org/ver10/schema");
                nsMgr.AddNamespace("tns1", @"http://www.onvif.org/ver10/topics");
                nsMgr.AddNamespace("tnsaxis", @"http://www.axis.com/2009/event/topics");
                nsMgr.AddNamespace("wsnt", @"http://docs.oasis-open.org/wsn/b-2");
                nsMgr.AddNamespace("wsa5", @"http://www.w3.org/2005/08/addressing");

                // The // axis matches notifications at any depth, so one metadata document can
                // carry several events.
                var nodesToWalk = doc.XPathSelectElements("//wsnt:NotificationMessage", nsMgr);
                ParseRealtimeEvents(nodesToWalk, nsMgr);
            }
            catch (Exception ex)
            {
                // When the XML cannot be handled, the raw metadata is logged next to the exception
                // so the payload can be inspected.
                Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + Address, "RealtimeEventCallback()", ex);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Warning, metadata);
            }
        }

        /// <summary>
        /// Turns a batch of notifications into one ISMessage whose results map a new GUID to a
        /// pipe-separated event string. For port 1 going to state 0 on controller 7 the string is
        /// IO001|&lt;date&gt;|7|IO|1|0, while call events carry only code, date and controller. Any
        /// exception, such as a missing Message element or SimpleItem key, abandons the rest of the
        /// batch and nothing is raised.
        /// </summary>
        private void ParseRealtimeEvents(IEnumerable<XElement> nodesToWalk, XmlNamespaceManager nsMgr)
        {
            try
            {
                DateTime dt = DateTime.MinValue;

                XElement xmlObject;
                string topic = string.Empty;
                Dictionary<string, string> dictTopicData = new Dictionary<string, string>();
                string eventDate = string.Empty;
                string eventCode = string.Empty;

                // One message collects every event of the batch. PointType stays None because port
                // details travel inside each result string.
                ISMessage msg = new ISMessage();
                msg.ControllerID = this.ControllerID;
                msg.CommandType = ISCommandType.EventReceived;
                msg.IPAddress = this.Address;
                msg.PointType = ISPoint.None;

                foreach (XElement notification in nodesToWalk)
                {
                    // Per-notification values are reset so a notification without a parsable time
                    // or code does not carry over the previous one's.
                    dt = DateTime.MinValue;
                    eventCode = string.Empty;
                    dictTopicData.Clear();

                    xmlObject = notification.XPathSelectElement(".//wsnt:Topic", nsMgr);

                    topic = xmlObject == null ? string.Empty : xmlObject.Value;

                    // If UtcTime does not parse, TryParse leaves dt at DateTime.MinValue and the
                    // event is stamped with that value.
                    DateTime.TryParse(notification.XPathSelectElement(".//tt:Message", nsMgr).Attribute("UtcTime").Value, out dt);
                    // There are two spaces between year and hour. The same format is written to
                    // the ini file and later read back with DateTime.Parse.
                    eventDate = dt.ToString("MMM dd, yyyy  HH:mm:ss");

                    // Name and Value pairs are collected only for these topic families; any other
                    // topic leaves the dictionary empty and falls to the default case. The
                    // Contains test is broader than the exact cases below, so an unlisted Device
                    // topic is collected and then skipped.
                    if (topic.Contains("AccessControl") || // ACAEvent
                        topic.Contains("Door") || // Doors keeping their native statuses
                        topic.Contains("Device") || // Inputs/Relays
                        topic.Contains("Call"))   // A1601 Call events
                    {
                        foreach (var simpleItem in notification.XPathSelectElements(".//tt:SimpleItem", nsMgr))
                        {
                            // A repeated Name within one notification makes Add throw, which ends
                            // the whole batch in the outer catch.
                            dictTopicData.Add(simpleItem.Attribute("Name").Value, simpleItem.Attribute("Value").Value);
                        }
                    }

                    // The exact topic decides the event code. Each case reads the keys it needs
                    // directly, so a notification missing one of them throws.
                    switch (topic)
                    {
                        case "tns1:Device/tnsaxis:IO/Port":
                            // Port -1 is skipped with continue, which moves on to the next
                            // notification rather than just leaving the switch.
                            if (dictTopicData["port"] == "-1")
                            {
                                continue;// ignore events from non IO Ports
                            }
                            else
                            {
                                // State 0 maps to IO001 and any other state to IO002. The raw port
                                // and state follow the IO marker in the result.
                                if (dictTopicData["state"] == "0")
                                {
                                    eventCode = "IO001";
                                }
                                else
                                {
                                    eventCode = "IO002";
                                }

                                msg.results.Add(Guid.NewGuid().ToString(), eventCode + "|" + eventDate + "|" + ControllerID.ToString() + "|IO|" + dictTopicData["port"] + "|" + dictTopicData["state"]);
                            }
                            break;
                        case "tnsaxis:Call/State":
                            // Only Calling (SE100) and Active (SE101) produce a result; any other
                            // CallState leaves eventCode empty and nothing is added.
                            if (dictTopicData["CallState"] == "Calling")
                            {
                                eventCode = "SE100";
                            }

                            if (dictTopicData["CallState"] == "Active")
                            {
                                eventCode = "SE101";
                            }

                            //Prevent unknown event codes
                            if (eventCode != string.Empty)
                            {
                                //Add eventCode to Message                 
                                msg.results.Add(Guid.NewGuid().ToString(), eventCode + "|" + eventDate + "|" + ControllerID.ToString());
                            }

                            break;
                        case "tnsaxis:Call/StateChange":
                            // NoAnswer, Terminated and AcceptedByRemote map to SE102, SE103 and
                            // SE104; any other reason is dropped.
                            if (dictTopicData["Reason"] == "NoAnswer")
                            {
                                eventCode = "SE102";
                            }

                            if (dictTopicData["Reason"] == "Terminated")
                            {
                                eventCode = "SE103";
                            }

                            if (dictTopicData["Reason"] == "AcceptedByRemote")
                            {
                                eventCode = "SE104";
                            }
                            //Prevent unknown event codes
                            if (eventCode != string.Empty)
                            {
                                //Add eventCode to Message 
                                msg.results.Add(Guid.NewGuid().ToString(), eventCode + "|" + eventDate + "|" + ControllerID.ToString());
                            }
                            break;
                        case "tns1:Device/Trigger/Relay":
                            // Active in any letter case gives OO002, and every other LogicalState
                            // gives OO001. The relay token and the raw state text follow in the
                            // result.
                            if (dictTopicData["LogicalState"].Equals("active", StringComparison.InvariantCultureIgnoreCase))
                            {
                                eventCode = "OO002";
                            }
                            else
                            {
                                eventCode = "OO001";
                            }
                            msg.results.Add(Guid.NewGuid().ToString(), eventCode + "|" + eventDate + "|" + ControllerID.ToString() + "|IO|" + dictTopicData["RelayToken"] + "|" + dictTopicData["LogicalState"]);
                            break;
                        default:
                            // Unrecognized topics are skipped, but their time has already been
                            // stored in dt.
                            continue;
                    }
                }

                // The event is raised only when at least one notification produced a result.
                if (msg.results.Count > 0)
                {
                    EventAvailable(this, new ISMessageArgs { message = msg });
                }

                // dt holds the time of the last notification walked, skipped ones included. With
                // an empty batch it is still DateTime.MinValue, and that value is what gets
                // stored.
                _lastEventDate = dt;
                _iniFile.IniWriteValue("EventDate", Address, _lastEventDate.ToString("MMM dd, yyyy  HH:mm:ss"));
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
            }
        }
        #endregion

        #region Polling
        /// <summary>
        /// Opens the realtime event connection when the parser is initialized and both credentials
        /// are non-empty, seeds _lastEventDate from the ini file on first use, then starts the
        /// parser. A concurrent call sees _attemptingRealtimeConnect under the lock and does
        /// nothing. Any exception marks the controller disconnected and not ready for commands.
        /// Elapsed time is logged at TRACE level.
        /// </summary>
        private void StartRealtimePolling()
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();
            try
            {
                lock (_realtimeEventParserObject)
                {
                    // _attemptingRealtimeConnect goes back to false after the attempt ends,
                    // whether Start succeeds, the status or credential check below fails, or an
                    // exception is caught.
                    if (!_attemptingRealtimeConnect)
                    {
                        _attemptingRealtimeConnect = true;
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - StartRealtimePolling()");
                        // In any other parser state, or with an empty credential, nothing connects
                        // and _reconnectRealtime stays set, so a later heartbeat tries again.
                        if (_eventParser.Status == AxisMediaParserLib.EventParserStatus.stInitialized &&
                            _eventParser.MediaPassword != string.Empty && _eventParser.MediaUsername != string.Empty)
                        {
                            buffer = null;
                            _eventParser.Connect(out _cookieID, out _numStreams, out buffer);
                            // Only the first connect reads the ini file; after that,
                            // _lastEventDate comes from parsed events.
                            if (_lastEventDate == DateTime.MinValue)
                            {
                                string d = _iniFile.IniReadValue("EventDate", Address);
                                // With no stored value a fixed default start date is used;
                                // otherwise the string written by ParseRealtimeEvents is parsed
                                // back.
                                if (d == string.Empty)
                                {
                                    _lastEventDate = DateTime.Parse("1/1/2000 00:00:00");
                                }
                                else
                                {
                                    _lastEventDate = DateTime.Parse(d);
                                }
                            }
                            // The flags are cleared only after Start returns, so an exception from
                            // Connect or Start leaves a reconnect pending.
                            _eventParser.Start();
                            _attemptingRealtimeConnect = false;
                            _reconnectRealtime = false;
                        }
                        // Also reached when the status or credential check fails, which releases
                        // the guard without a connect.
                        _attemptingRealtimeConnect = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
                _attemptingRealtimeConnect = false;
                // Marking the controller disconnected makes QueueCommand drop new commands and
                // ProcessQueues stop dequeuing until GetSystemDateTime reports it online again.
                Connected = false;
                _readyForCommands = false;
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - StartRealtimePolling() Elapsed Time:" + sw.ElapsedMilliseconds.ToString());
        }

        /// <summary>
        /// Stops and disconnects the parser only when its Status is connected, so calling it on an
        /// idle parser does nothing. Errors are logged and not rethrown, so the credential setters
        /// and GetSystemDateTime carry on.
        /// </summary>
        private void StopRealtimePolling()
        {
            lock (_realtimeEventParserObject)
            {
                try
                {
                    // Stop comes before Disconnect, the reverse of the Connect then Start order in
                    // StartRealtimePolling.
                    if (_eventParser.Status == AxisMediaParserLib.EventParserStatus.stConnected)
                    {
                        _eventParser.Stop();
                        _eventParser.Disconnect();
                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + ControllerID.ToString() , "StopRealtimePolling()", ex);
                }
            }
        }
        #endregion

        #region Time Functions
        /// <summary>
        /// Heartbeat that asks the controller for its clock through date.cgi and treats any
        /// non-empty reply as proof that it is reachable. A parsed reply raises an SE009 controller
        /// time event, adds PO001 if the controller had been marked offline, restarts realtime
        /// polling when a reconnect is pending, and zeroes the missed count. An empty reply or an
        /// exception counts as one missed heartbeat.
        /// </summary>
        protected void GetSystemDateTime()
        {
            Stopwatch sw = new Stopwatch();
            sw.Start();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - GetSystemDateTime()");

            try
            {
                string requestString;
                requestString = SSL ? string.Format("https://{0}:{1}/axis-cgi/date.cgi?action=get", Address, Port) :
                                      string.Format("http://{0}:{1}/axis-cgi/date.cgi?action=get", Address, Port);

                string fromController = ChilKatHttp("GetSystemDateTime()", requestString, 5, 5);
                if (fromController != string.Empty)
                {
                    // The reply must be a date string that DateTime.Parse accepts; otherwise the
                    // exception counts as a missed heartbeat.
                    DateTime dt = DateTime.Parse(fromController);
                    ISMessage msg = new ISMessage();
                    msg.ControllerID = this.ControllerID;
                    msg.CommandType = ISCommandType.ControllerTime;
                    msg.IPAddress = this.Address;
                    msg.PointType = ISPoint.None;
                    // Result layout is code, reported time, controller ID and CONTROLLER, followed
                    // by three empty fields.
                    msg.results.Add(Guid.NewGuid().ToString(), ISEventCodes.SE009_CONTROLLER_TIME + "|" + dt.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this.ControllerID.ToString() + "|CONTROLLER|||");
                    // Coming back online sets _reconnectRealtime so the realtime connection is
                    // rebuilt just below in the same call.
                    if (!Connected)
                    {
                        //NotConncted so we reconnect and send a message
                        msg.results.Add(Guid.NewGuid().ToString(), ISEventCodes.PO001_ONLINE + "|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this.ControllerID.ToString() + "|CONTROLLER|||");
                        Connected = true;
                        this._reconnectRealtime = true;
                    }
                    EventAvailable(this, new ISMessageArgs { message = msg });

                    // Stop runs first so the parser leaves the connected state before
                    // StartRealtimePolling checks it. _readyForCommands is set after this attempt,
                    // which lets NeedsProcessQueue report queued commands again.
                    if (_reconnectRealtime)
                    {
                        StopRealtimePolling();
                        StartRealtimePolling();
                        this._readyForCommands = true;
                    }
                    _missedHeartbeat = 0;
                }
                else
                {
                    _missedHeartbeat++;
                }
            }
            catch (Exception ex)
            {
                _missedHeartbeat++;
                Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + ControllerID.ToString() + " - Address " + Address, "GetSystemDateTime()", ex);
            }
            finally
            {
                // ProcessQueues calls this method while already holding _systemTimeObject, and
                // lock is re-entrant on the same thread, so this does not block. The timestamp is
                // taken at completion, so the next heartbeat comes a full interval after this one
                // ends, however long it took.
                lock (_systemTimeObject)
                {
                    _dateRequested = false;
                    _lastSystemTimeRequest = DateTime.Now;
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - A9188 LastSystemTimeRequest Set() - DateRequested : " + _dateRequested.ToString() + " _lastSystemTimeRequest : " + _lastSystemTimeRequest.ToString("MMM dd, yyyy HH:mm:ss:fff"));
                }
            }
            sw.Stop();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - GetSystemDateTime() Elapsed Time:" + sw.ElapsedMilliseconds.ToString());

        }
        #endregion

        #region Command Queueing
        /// <summary>
        /// Called when NeedsProcessQueue reports work. It first runs a heartbeat if one is due and
        /// handles the offline transition, then dequeues at most one command and runs it.
        /// ProcessingQueue is cleared in the finally block on every path through the second try,
        /// including the early return when there is nothing to do.
        /// </summary>
        internal void ProcessQueues()
        {
            try
            {
                //SanityCheck that controller is connected 
                //If not connected after max time interval, trigger a disconnect message and drop the endpoint

                lock (_systemTimeObject)
                {
                    // A heartbeat is due when SYTEM_HEARTBEAT_INTERVAL seconds have passed since
                    // the last request finished and none is in flight. For example, a request that
                    // finished 10.5 seconds ago makes the next one due.
                    if (_lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < System.DateTime.Now && !_dateRequested)
                    {
                        _dateRequested = true;
                        GetSystemDateTime();
                    }
                }

                // With MAX_MISSED_HEARTBEATS at 2, misses counted 1, 2, 3 report offline at the
                // third. The Connected test means PO003 is sent once per outage.
                if (_missedHeartbeat > MAX_MISSED_HEARTBEATS && Connected)
                {
                    ISMessage msg = new ISMessage();
                    msg.ControllerID = this.ControllerID;
                    msg.CommandType = ISCommandType.ControllerHeartbeatFailed;
                    msg.IPAddress = this.Address;
                    msg.PointType = ISPoint.None;
                    msg.results.Add(Guid.NewGuid().ToString(), ISEventCodes.PO003_OFFLINE + "|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this.ControllerID.ToString() + "|CONTROLLER|||");
                    // The counter and timestamp are reset so the next heartbeat waits a full
                    // interval and counting starts over.
                    _missedHeartbeat = 0;

                    _lastSystemTimeRequest = DateTime.Now;
                    // Queued commands are discarded rather than kept. None run again until a
                    // heartbeat succeeds and a realtime restart sets _readyForCommands.
                    _readyForCommands = false;
                    lock (_commandListLock)
                    {
                        _commandQueue.Clear();
                    }

                    EventAvailable(this, new ISMessageArgs { message = msg });
                    Connected = false;
                    _endpoint = null;
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
            }

            Stopwatch sw = new Stopwatch();
            Guid newGuid = Guid.NewGuid();
            sw.Start();
            string type = string.Empty;

            try
            {
                ISCommand cmd = null;
                lock (_commandListLock)
                {
                    // Nothing runs while disconnected, and the return still passes through the
                    // finally block.
                    if (!_commandQueue.Any() || !Connected)    //commands to execute
                    {
                        return;
                    }

                    // The command is dequeued under the lock and run outside it, so QueueCommand
                    // is not blocked during slow device calls. A command that throws is lost, not
                    // requeued.
                    cmd = _commandQueue.Dequeue();

                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - A9188 Command Dequeued - " + Address + " - Command Count : " + _commandQueue.Count.ToString());

                }

                type = cmd.CommandType.ToString();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, string.Format("{0} - {1} - {2} - {3} GUID : {4}", "A9188", System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, type, newGuid));

                // Parameters are read by fixed keys and cast, so a missing key or a wrong type
                // throws into the catch below. Command types without a case are dequeued and
                // ignored.
                switch (cmd.CommandType)
                {
                    case ISCommandType.TimeSynchronization:
                        string timezone = (string)cmd.Parameters["timezone"];
                        bool adjustDST = (bool)cmd.Parameters["adjustDST"];
                        SetSystemDateTime(timezone, adjustDST);
                        break;
                    case ISCommandType.SetIODefinition:
                        ChangeIOType((List<AxisIoDefinition>)cmd.Parameters["definitions"]);
                        break;
                    case ISCommandType.SetIOState:
                        ChangeRelayState((List<AxisIoDefinition>)cmd.Parameters["definitions"]);
                        break;
                    case ISCommandType.AddTriggerAndMacro:
                        List<AxisTriggerAndMacro> macros = (List<AxisTriggerAndMacro>)cmd.Parameters["macros"];
                        AddTriggerAndMacro(macros);
                        break;
                    case ISCommandType.ClearTriggerAndMacro:
                        ClearTriggerAndMacro();
                        break;
                }


            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + Address, "ProcessQueues()", ex);
            }
            finally
            {
                this.ProcessingQueue = false;
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, string.Format("{0} - {1} -  A9188 ProcessingQueue Changed : {2}  ",System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, this.ProcessingQueue));
                sw.Stop();
                if (type != string.Empty)
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, string.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, type, sw.ElapsedMilliseconds, newGuid));
                }
            }
        }


        #endregion
        #region IO Modal
        /// <summary>
        /// Sends three requests in order: the POSIX time zone, then SyncSource None with the DST
        /// flag, then the current local time for timeZone from ISTimeZone. Responses are not
        /// inspected. If the POSIX string encodes to empty, an SE987 failure event is raised
        /// instead and nothing is sent.
        /// </summary>
        internal void SetSystemDateTime(string timeZone, bool adjustDST)
        {
            try
            {
                if (timeZone != null)
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - SetSystemDateTime() - " + timeZone);
                }
                else
                {

                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, System.DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - SetSystemDateTime() - " + "TIMEZONE IS NULL");
                }
                _posixString = ISTimeZone.Instance.GetPOSIXString(timeZone);
                // URL encoding keeps characters such as spaces, commas and plus signs in the POSIX
                // string from breaking the query.
                string encodedPOSIXString = HttpUtility.UrlEncode(_posixString);
                if (encodedPOSIXString != string.Empty)
                {
                    string response = string.Empty;
                    string requestString;
                    requestString = SSL ? string.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.POSIXTimeZone={2}", Address, Port, encodedPOSIXString) :
                                          string.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.POSIXTimeZone={2}", Address, Port, encodedPOSIXString);

                    response = ChilKatHttp("SetSystemDateTime()", requestString, 10, 10);

                    // adjustDST is sent as yes or no for DST.Enabled in the same request as
                    // SyncSource None.
                    requestString = SSL ? string.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.SyncSource={2}&root.Time.DST.Enabled={3}", Address, Port, "None", adjustDST ? "yes" : "no") :
                                          string.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.SyncSource={2}&root.Time.DST.Enabled={3}", Address, Port, "None", adjustDST ? "yes" : "no");

                    response = ChilKatHttp("SetSystemDateTime()", requestString, 10, 10);

                    // The date and time fields are sent unpadded, so month 3 and minute 5 appear
                    // as 3 and 5. They are the local time of timeZone as computed by
                    // GetDateTimeNow.
                    DateTime dt = ISTimeZone.Instance.GetDateTimeNow(timeZone, adjustDST);
                    requestString = SSL ? string.Format("https://{0}:{1}/axis-cgi/date.cgi?action=set&year={2}&month={3}&day={4}&hour={5}&minute={6}&second={7}", Address, Port, dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second) :
                                          string.Format("http://{0}:{1}/axis-cgi/date.cgi?action=set&year={2}&month={3}&day={4}&hour={5}&minute={6}&second={7}", Address, Port, dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);

                    response = ChilKatHttp("SetSystemDateTime()", requestString, 10, 10);
                }
                else
                {
                    ISMessage msg = new ISMessage();
                    msg.ControllerID = this.ControllerID;
                    msg.CommandType = ISCommandType.TimeSynchronization;
                    msg.IPAddress = this.Address;
                    msg.PointType = ISPoint.None;
                    // The failure result ends with a separator after the controller ID.
                    msg.results.Add(Guid.NewGuid().ToString(), ISEventCodes.SE987_A1001_TIMEZONE_SYNC_FAILURE + "|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + this.ControllerID.ToString() + "|");
                    EventAvailable(this, new ISMessageArgs { message = msg });
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
            }
        }

        /// <summary>
        /// Makes the device's action rules and configurations match the given macros. Each
        /// InputTriggersOutput macro yields two output configurations and an On and Off rule; other
        /// macro types add nothing. Items already on the device with a wanted name are kept and
        /// every other rule and configuration is removed. Missing configurations are then added and
        /// their IDs recorded, and missing rules are added with PrimaryAction switched from
        /// configuration name to ID. An exception stops the remaining steps and leaves the device
        /// partly updated.
        /// </summary>
        internal void AddTriggerAndMacro(List<AxisTriggerAndMacro> macros)
        {
            try
            {
                Dictionary<string, string> actionConfigDictionary = new Dictionary<string, string>();
                NewActionRule ara;
                FilterType eventSource;
                List<NewActionConfiguration> lstNewActionConfigurations = new List<NewActionConfiguration>();
                List<NewActionRule> lstNewActionRules = new List<NewActionRule>();

                foreach (AxisTriggerAndMacro atm in macros)
                {
                    if (atm.Macro == MacroType.InputTriggersOutput)
                    {
                        NewActionConfiguration nac = new NewActionConfiguration();
                        nac.Parameters = new ActionParameters();
                        List<ActionParameter> lstParameters = new List<ActionParameter>();
                        // Each output gets two configurations, "IO{port}High" and "IO{port}Low".
                        // For example, output 2 gets IO2High and IO2Low. Two macros driving the
                        // same output share these two configurations.
                        nac.Name = string.Format("IO{0}High", atm.OutputPort);
                        nac.TemplateToken = "com.axis.action.fixed.io.toggle";
                        lstParameters.Add(new ActionParameter { Name = "port", Value = atm.OutputPort.ToString() });
                        lstParameters.Add(new ActionParameter { Name = "state", Value = "high" });
                        lstParameters.Add(new ActionParameter { Name = "duration", Value = "0" });
                        nac.Parameters.Parameter = lstParameters.ToArray();
                        if (!lstNewActionConfigurations.Exists(n => n.Name == nac.Name))
                            lstNewActionConfigurations.Add(nac);

                        nac = new NewActionConfiguration();
                        nac.Parameters = new ActionParameters();
                        lstParameters = new List<ActionParameter>();
                        nac.Name = string.Format("IO{0}Low", atm.OutputPort);
                        nac.TemplateToken = "com.axis.action.fixed.io.toggle";
                        lstParameters.Add(new ActionParameter { Name = "port", Value = atm.OutputPort.ToString() });
                        lstParameters.Add(new ActionParameter { Name = "state", Value = "low" });
                        lstParameters.Add(new ActionParameter { Name = "duration", Value = "0" });
                        nac.Parameters.Parameter = lstParameters.ToArray();
                        if (!lstNewActionConfigurations.Exists(n => n.Name == nac.Name))
                            lstNewActionConfigurations.Add(nac);

                        ara = new NewActionRule();
                        // The On rule fires on EventCodeTrigger and the Off rule on
                        // EventCodeRestore. For example, input 1 driving output 2 gives rules
                        // named Input 1 Triggers Output 2 - On and Input 1 Triggers Output 2 -
                        // Off.
                        ara.Name = string.Format("Input {0} Triggers Output {1} - On", atm.IOPort, atm.OutputPort);
                        GenerateTopic(atm, true, out eventSource);
                        ara.StartEvent = eventSource;
                        // With OutputStateHigh, the On rule sets the output high and the Off rule
                        // sets it low; otherwise the two are swapped. For now PrimaryAction holds
                        // the configuration name.
                        ara.PrimaryAction = atm.OutputStateHigh ? string.Format("IO{0}High", atm.OutputPort) : string.Format("IO{0}Low", atm.OutputPort);
                        ara.Enabled = true;
                        lstNewActionRules.Add(ara);

                        ara = new NewActionRule();
                        ara.Name = string.Format("Input {0} Triggers Output {1} - Off", atm.IOPort, atm.OutputPort);
                        GenerateTopic(atm, false, out eventSource);
                        ara.StartEvent = eventSource;
                        ara.PrimaryAction = atm.OutputStateHigh ? string.Format("IO{0}Low", atm.OutputPort) : string.Format("IO{0}High", atm.OutputPort);
                        ara.Enabled = true;
                        lstNewActionRules.Add(ara);
                    }
                }

                // Rules are matched by name only, so a device rule with a wanted name is kept even
                // if its trigger or action differ. After the first match the name leaves the
                // wanted list, so any further device rule with the same name is removed.
                ActionRule[] currentActionRules = _triggerAndMacroActionService.GetActionRules();
                if (currentActionRules.Length > 0)
                {
                    foreach (ActionRule ar in currentActionRules)
                    {
                        if (lstNewActionRules.Exists(arta => arta.Name == ar.Name))
                        {
                            NewActionRule needed = lstNewActionRules.First(n => n.Name == ar.Name);
                            lstNewActionRules.Remove(needed);
                        }
                        else
                        {
                            _triggerAndMacroActionService.RemoveActionRule(ar.RuleID);
                        }
                    }
                }

                // Configurations are reconciled after rules, so rules referring to removed
                // configurations are already gone. Each kept configuration records its device ID
                // for the rule step.
                ActionConfiguration[] currentActionConfigurations = _triggerAndMacroActionService.GetActionConfigurations();
                if (currentActionConfigurations.Length > 0)
                {
                    foreach (ActionConfiguration ac in currentActionConfigurations)
                    {
                        if (lstNewActionConfigurations.Exists(n => n.Name == ac.Name))
                        {
                            actionConfigDictionary.Add(ac.Name, ac.ConfigurationID);
                            NewActionConfiguration needed = lstNewActionConfigurations.First(n => n.Name == ac.Name);
                            lstNewActionConfigurations.Remove(needed);
                        }
                        else
                        {
                            _triggerAndMacroActionService.RemoveActionConfiguration(ac.ConfigurationID);
                        }
                    }
                }

                // The ID returned for each added configuration is recorded under its name.
                if (lstNewActionConfigurations.Count > 0)
                {
                    string configID;
                    foreach (NewActionConfiguration nac in lstNewActionConfigurations)
                    {
                        configID = _triggerAndMacroActionService.AddActionConfiguration(nac);
                        actionConfigDictionary.Add(nac.Name, configID);
                    }
                }

                if (lstNewActionRules.Count > 0)
                {
                    foreach (NewActionRule nar in lstNewActionRules)
                    {
                        // Every wanted rule names an IO{port}High or IO{port}Low configuration
                        // built in the same pass. That name was either kept or added above, so the
                        // lookup finds its ID.
                        nar.PrimaryAction = actionConfigDictionary[nar.PrimaryAction];
                        _triggerAndMacroActionService.AddActionRule(nar);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
            }

        }

        /// <summary>
        /// Removes every action rule and then every action configuration from the device, skipping
        /// a list that comes back null. An exception stops the rest and is logged.
        /// </summary>
        internal void ClearTriggerAndMacro()
        {
            try
            {
                ActionRule[] actionRules = _triggerAndMacroActionService.GetActionRules();
                ActionConfiguration[] actionConfigurations;
                if (actionRules != null)
                {
                    foreach (ActionRule ar in actionRules)
                    {
                        _triggerAndMacroActionService.RemoveActionRule(ar.RuleID);
                    }
                } 
                actionConfigurations = _triggerAndMacroActionService.GetActionConfigurations();
                if (actionConfigurations != null)
                {
                    foreach (ActionConfiguration ac in actionConfigurations)
                    {
                        _triggerAndMacroActionService.RemoveActionConfiguration(ac.ConfigurationID);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
            }
        }

        /// <summary>
        /// Builds the event filter for one side of a macro: the start side uses EventCodeTrigger
        /// and the other side EventCodeRestore. IO001 and IO002 give an IO port topic filtered on
        /// port a.Door and the matching state; any other code leaves trigger null.
        /// </summary>
        private void GenerateTopic(AxisTriggerAndMacro a, bool isStart, out FilterType trigger)
        {
            trigger = null;
            string trigEvent = isStart ? a.EventCodeTrigger : a.EventCodeRestore;
            switch (trigEvent)
            {
                case "IO001":
                    {
                        // The state filter value follows the event code: 0 for IO001 and 1 for
                        // IO002.
                        trigger = FormatTopicExpression("tns1:Device/tnsaxis:IO/Port",
                            string.Format("boolean(//SimpleItem[@Name=\"port\" and @Value=\"{0}\"]) and boolean(//SimpleItem[@Name=\"state\" and @Value=\"0\"])", a.Door));
                        break;
                    }
                case "IO002":
                    {
                        trigger = FormatTopicExpression("tns1:Device/tnsaxis:IO/Port",
                            string.Format("boolean(//SimpleItem[@Name=\"port\" and @Value=\"{0}\"]) and boolean(//SimpleItem[@Name=\"state\" and @Value=\"1\"])", a.Door));
                        break;
                    }
            }
        }
        /// <summary>
        /// Wraps the topic expression as a raw XML element in the Any array of a FilterType. The
        /// message content filter is added too when it is given and not blank.
        /// </summary>
        private static FilterType FormatTopicExpression(string topicFilter, string messageFilter = null)
        {
            var xmlList = new List<XmlElement>();
            xmlList.Add(ToXml(TOPIC_XML, topicFilter));

            if (!string.IsNullOrWhiteSpace(messageFilter))
            {
                xmlList.Add(ToXml(MESSAGE_XML, messageFilter));
            }

            //Pass any xml elements to the FilterType filter element
            return new FilterType { Any = xmlList.ToArray() };
        }

        /// <summary>
        /// data is inserted into the template as raw text, so it must already be valid XML content.
        /// The header is prepended and the parsed root element is returned.
        /// </summary>
        private static XmlElement ToXml(string xml, string data)
        {
            string doc = DocumentHeader + string.Format(xml, data);
            XmlDocument document = new XmlDocument();
            document.LoadXml(doc);
            return document.DocumentElement;
        }
        #endregion
        #region Realtime Camera Settings
        /// <summary>
        /// Sends one SetPort call carrying a Port object for each definition. Inputs and supervised
        /// inputs get their mode, active state (closed when grounded, otherwise open) and optional
        /// name, and supervised inputs also get their trigger ranges. Outputs become open collector
        /// outputs with Active sent explicitly. A definition of any other type is sent with only
        /// its PortId.
        /// </summary>
        private void ChangeIOType(List<AxisIoDefinition> definitions)
        {
            try
            {
                //Port Property Object List
                List<AxisInterface.AxisGPIOService.Port> lstPropertiesToApply = new List<AxisInterface.AxisGPIOService.Port>();

                foreach (AxisIoDefinition aio in definitions)
                {
                    //Build each Port Properties Object and add to list
                    Port tempPortProperty = new Port();
                    tempPortProperty.PortId = aio.IoNumber.ToString();
                    switch (aio.IoDefinition)
                    {
                        case IOType.Input:
                        case IOType.SupervisedInput:
                            {
                                tempPortProperty.CurrentMode = aio.IoDefinition == IOType.Input ? "DigitalInput" : "SupervisedInput";
                                tempPortProperty.InputProperties = new Properties();

                                tempPortProperty.InputProperties.ActiveState = aio.ActiveStateIsGrounded ? "closed" : "open";

                                if (!string.IsNullOrEmpty(aio.Name))
                                {
                                    tempPortProperty.InputProperties.NiceName = aio.Name;
                                }

                                if (aio.IoDefinition == IOType.SupervisedInput)
                                {
                                    List<AxisInterface.AxisGPIOService.SupervisionRange> p = new List<AxisInterface.AxisGPIOService.SupervisionRange>();
                                    foreach (AxisSupervisedTriggers ast in aio.settings)
                                    {
                                        AxisInterface.AxisGPIOService.SupervisionRange q = new SupervisionRange();
                                        // The trigger's enum state name is lowercased, so a value
                                        // named Open is sent as open.
                                        q.State = ast.State.ToString().ToLower();
                                        q.LowerLimit = ast.LowerLimit;
                                        q.UpperLimit = ast.UpperLimit;
                                        p.Add(q);
                                    }
                                    tempPortProperty.SupervisedInput.Triggers = p.ToArray();
                                }



                            }
                            break;
                        case IOType.Output:
                            tempPortProperty.CurrentMode = "OpenCollectorOutput";
                            tempPortProperty.OutputProperties = new Properties();
                            if (!string.IsNullOrEmpty(aio.Name))
                            {
                                tempPortProperty.OutputProperties.NiceName = aio.Name;
                            }

                            tempPortProperty.Active = aio.Active;
                            // XmlSerializer writes a value-type member only when its matching
                            // Specified flag is true, so without this line Active would not be
                            // sent.
                            tempPortProperty.ActiveSpecified = true;
                            tempPortProperty.OutputProperties.ActiveState = aio.ActiveStateIsGrounded ? "closed" : "open";
                            break;
                    }

                    //Add the port to the port configuration list
                    lstPropertiesToApply.Add(tempPortProperty);
                }

                //Call the SetPort method
                _gpio.SetPort(lstPropertiesToApply.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + Address, "ChangeIOType()", ex);
            }
        }

        /// <summary>
        /// Sets only Active, plus the name when one is given, for each listed port and sends them
        /// all in one SetPort call. Mode and active state are left unchanged.
        /// </summary>
        private void ChangeRelayState(List<AxisIoDefinition> definitions)
        {
            try
            {
                //Port Property Object List
                List<AxisInterface.AxisGPIOService.Port> lstPropertiesToApply = new List<AxisInterface.AxisGPIOService.Port>();

                foreach (AxisIoDefinition aio in definitions)
                {
                    //Build each Port Properties Object and add to list
                    Port tempPortProperty = new Port();
                    tempPortProperty.PortId = aio.IoNumber.ToString();

                    if (!string.IsNullOrEmpty(aio.Name))
                    {
                        tempPortProperty.OutputProperties = new Properties();
                        tempPortProperty.OutputProperties.NiceName = aio.Name;
                    }                    
                    tempPortProperty.Active = aio.Active;
                    tempPortProperty.ActiveSpecified = true;

                    //Add the port to the port configuration list
                    lstPropertiesToApply.Add(tempPortProperty);
                }

                //Call the SetPort method
                _gpio.SetPort(lstPropertiesToApply.ToArray());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, "Controller " + Address, "ChangeRelayState()", ex);
            }

        }
        #endregion

        #region Helpers

        /// <summary>
        /// True when no processing run is active and either commands are queued while connected and
        /// ready, or a heartbeat is due. The locks are taken in the order _systemTimeObject, then
        /// _commandListLock.
        /// </summary>
        internal bool NeedsProcessQueue()
        {
            bool bReturn = false;
            lock (_systemTimeObject)
            {
                lock (_commandListLock)
                {
                    bReturn = (!this.ProcessingQueue &&
                        ((_commandQueue.Any() && (Connected) && this._readyForCommands) ||
                        (_lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < System.DateTime.Now && !_dateRequested)));
                }
            }
            return bReturn;
        }

        /// <summary>
        /// Commands that arrive while disconnected are dropped silently, not held until the
        /// controller returns.
        /// </summary>
        internal void QueueCommand(ISCommand cmd)
        {
            try
            {
                lock (_commandListLock)
                {
                    if (Connected)
                    {
                        _commandQueue.Enqueue(cmd);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Warning, ex);
            }
        }
        #endregion
    }
}
