/*
 * Talks to one networked device over HTTP and through an event parser, turning its replies into
 * pipe-separated ISMessage results raised through EventAvailable. A periodic caller asks
 * NeedsProcessQueue and then calls ProcessQueues. ProcessQueues polls the device date once per
 * heartbeat interval and runs at most one queued command per call. A good poll marks the
 * controller connected and restarts the event parser when a restart is pending. Repeated failed
 * polls report a communication failure, clear the queue and drop to disconnected. Incoming XML
 * notifications become IO and call-state results, and the time of the last one is saved to the INI
 * file under the device address.
 */
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using AxisMediaParserLib;
using System.Web;

namespace AxisInterface
{
    internal partial class A8004Controller : WebController
    {
        /// <summary>
        /// Raised directly with each batch of results, so a handler must be attached before polling
        /// or the event stream begins.
        /// </summary>
        internal event ISEventHandler EventAvailable;
        internal static readonly string AXIS_INI_FILE = "axis2000.ini";
        /// <summary>
        /// Seconds between date polls, counted from when the previous poll finished rather than
        /// when it started.
        /// </summary>
        internal static readonly int SYTEM_HEARTBEAT_INTERVAL = 10;
        /// <summary>
        /// A failure is reported once the miss count exceeds this value, which is on the third poll
        /// in a row that fails.
        /// </summary>
        internal static readonly int MAX_MISSED_HEARTBEATS = 2;
        /// <summary>
        /// Shared by every controller instance; each one reads and writes only its own key, its
        /// address, under the EventDate section.
        /// </summary>
        private static ISINIFile _iniFile;
        /// <summary>
        /// Time of the most recent realtime event; MinValue means it has not yet been loaded from
        /// the INI file.
        /// </summary>
        private DateTime _lastEventDate;
        /// <summary>
        /// When the last date poll finished; guarded by _systemTimeObject and compared with the
        /// heartbeat interval to decide when the next poll is due.
        /// </summary>
        private DateTime _lastSystemTimeRequest;
        /// <summary>
        /// Set when credentials change or a poll finds the controller disconnected; each later
        /// successful poll retries the parser restart until StartRealtimePolling actually connects
        /// and clears it.
        /// </summary>
        private bool _reconnectRealtime;
        private bool _attemptingRealtimeConnect;
        /// <summary>
        /// True while a date poll is in flight, so a second poll is not started before the first
        /// one ends.
        /// </summary>
        private bool _dateRequested;
        private int StreamPort { get; set; }
        internal bool Connected { get; set; }
        internal bool SSL { get; set; }
        /// <summary>
        /// Required by NeedsProcessQueue before commands are drained; set after a good poll
        /// restarts realtime polling and cleared on failure.
        /// </summary>
        private bool _readyForCommands;
        private readonly AxisMediaParser _eventParser;
        private string _username;
        private string _password;
        /// <summary>
        /// Consecutive failed date polls; any successful poll sets it back to 0.
        /// </summary>
        private int _missedHeartbeat;
        private int _cookieID;
        private int _numStreams;
        /// <summary>
        /// Serialises Connect and Start against Stop and Disconnect on _eventParser.
        /// </summary>
        private readonly object _realtimeEventParserObject;
        /// <summary>
        /// Guards _dateRequested and _lastSystemTimeRequest.
        /// </summary>
        private readonly object _systemTimeObject;
        private object buffer;
        /// <summary>
        /// Credential used by every HTTP request here; the Password setter rebuilds it one
        /// character at a time.
        /// </summary>
        internal SecureString _securePassword;

        public override string Username
        {
            protected get
            {
                return _username;
            }
            set
            {
                _username = value;
                // The parser keeps its own copy of the credentials, so the new value is pushed to
                // it before the stream is restarted.
                _eventParser.MediaUsername = _username;
                try
                {
                    // The running stream still uses the old login, so it is stopped here, and the
                    // next successful date poll reconnects with the new one.
                    StopRealtimePolling();
                    _reconnectRealtime = true;
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Minimal, "Controller " + this.Address, "Username", ex);
                }
            }
        }

        public override string Password
        {
            protected get
            {
                return _password;
            }
            set
            {
                _password = value;
                _eventParser.MediaPassword = _password;
                // Clearing before appending keeps the secure copy equal to the plain password, so
                // HTTP requests and the parser use the same value.
                _securePassword.Clear();
                foreach (char ch in _password)
                {
                    _securePassword.AppendChar(ch);
                }
                try
                {
                    StopRealtimePolling();
                    _reconnectRealtime = true;
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Minimal, "Controller " + this.Address, "Password", ex);
                }
            }
        }

        private delegate void ProcessSystemDate();

        /// <summary>
        /// Chains to the overload, passing false as its last argument.
        /// </summary>
        internal A8004Controller(uint controllerID, string address, int port, int streamPort) : this(controllerID, address, port, streamPort, false)
        { }

        /// <summary>
        /// Writes the code in hex, so 255 is logged as 0xFF; a failure while logging is swallowed
        /// and this handler never throws.
        /// </summary>
        private void RealtimeEventOnError(int errorCode)
        {
            try
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Minimal, string.Format("{0} - RealtimeEventOnError - Code 0x{1:X}", this.Address, errorCode));
            }
            catch
            {
            }
        }

        private void RealtimeEventCallback(int cookieID, int sampleType, int sampleFlags, ulong startTime, ulong stopTime, string metadata)
        {
            try
            {
                // One metadata string can hold several notifications, and each
                // wsnt:NotificationMessage at any depth goes into a single batch.
                XDocument seedDoc = XDocument.Parse(metadata);
                // The tt and wsnt prefixes must match the XPath queries in ParseRealtimeEvents;
                // tns1 and tnsaxis appear only inside topic text, which is compared as a plain
                // string.
                XmlNamespaceManager nsMgr = new XmlNamespaceManager(new NameTable());
                nsMgr.AddNamespace("tt", "http://www.onvif.org/ver10/schema");
                nsMgr.AddNamespace("tns1", "http://www.onvif.org/ver10/topics");
                nsMgr.AddNamespace("tnsaxis", "http://www.axis.com/2009/event/topics");
                nsMgr.AddNamespace("wsnt", "http://docs.oasis-open.org/wsn/b-2");
                nsMgr.AddNamespace("wsa5", "http://www.w3.org/2005/08/addressing");
                var nodesToWalk = seedDoc.XPathSelectElements("//wsnt:NotificationMessage", nsMgr);
                ParseRealtimeEvents(nodesToWalk, nsMgr);
            }
            catch (Exception ex)
            {
                // The raw metadata is logged after the exception so a malformed document can be
                // inspected.
                Logger.Instance.LogException(ISLoggingLevel.Minimal, "Controller " + this.Address, "RealtimeEventCallback()", ex);
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Minimal, metadata);
            }
        }

        internal void ProcessQueues()
        {
            try
            {
                // _dateRequested is set under the lock before the call, so only one poll runs at a
                // time. GetSystemDateTime runs synchronously while the lock is held, and the lock
                // in its finally block is re-entered on the same thread, which Monitor allows.
                lock (this._systemTimeObject)
                {
                    if (this._lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < DateTime.Now && !this._dateRequested)
                    {
                        this._dateRequested = true;
                        this.GetSystemDateTime();
                    }
                }

                // Example: three failed polls bring _missedHeartbeat to 3, which is greater than
                // 2. The failure is reported only while Connected is true, so it fires once per
                // outage.
                if (this._missedHeartbeat > MAX_MISSED_HEARTBEATS && Connected)
                {
                    ISMessage message = new ISMessage();
                    message.ControllerID = ControllerID;
                    message.CommandType = ISCommandType.ControllerCommFailure;
                    message.IPAddress = Address;
                    message.PointType = ISPoint.Controller;
                    message.results.Add(Guid.NewGuid().ToString(), "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + ControllerID.ToString() + "|CONTROLLER|||");

                    // Resetting the counter and the poll time makes the next reconnect attempt
                    // wait a full interval.
                    this._missedHeartbeat = 0;
                    this._lastSystemTimeRequest = DateTime.Now;
                    _readyForCommands = false;

                    // Pending commands are discarded because they cannot be sent until the device
                    // answers a poll again.
                    lock (_commandListLock)
                        _commandQueue.Clear();

                    // Connected is cleared after the event is raised; the next successful poll
                    // adds a reconnect result and restarts realtime polling.
                    EventAvailable(this, new ISMessageArgs() { message = message });
                    Connected = false;

                    this._endpoint = null;
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, ex);
            }

            Stopwatch swQueueProcess = new Stopwatch();
            Guid queueProcessID = Guid.NewGuid();
            swQueueProcess.Start();
            string commandType = string.Empty;

            try
            {
                ISCommand cmd = null;
                lock (_commandListLock)
                {
                    // Returning here still runs the finally block, so ProcessingQueue is cleared
                    // even when nothing is dequeued.
                    if (!_commandQueue.Any() || !Connected)
                        return;

                    // One command is taken per call; NeedsProcessQueue decides whether another
                    // pass is needed.
                    cmd = _commandQueue.Dequeue();
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.VeryVerbose, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - A8004 Command Dequeued - " + this.Address + " - Command Count : " + _commandQueue.Count.ToString());
                }
                commandType = cmd.CommandType.ToString();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, string.Format("{0} - {1} - {2} - {3} GUID : {4}", "A8004", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), this.Address, commandType, queueProcessID));

                // SyncSystemTime is the only type handled here. Its parameters must hold a string
                // timezone and a bool adjustDST, or the cast throws and is logged below.
                if (cmd.CommandType == ISCommandType.SyncSystemTime)
                {
                    string timezone = (string)cmd.Parameters["timezone"];
                    bool dst = (bool)cmd.Parameters["adjustDST"];
                    SetSystemDateTime(timezone, dst);
                }
            }
            catch(Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, "Controller " + Address, "ProcessQueues()", ex);
            }
            finally
            {
                // Cleared on every exit path so NeedsProcessQueue can schedule the next pass.
                ProcessingQueue = false;
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.VeryVerbose, string.Format("{0} - {1} -  A8004 ProcessingQueue Changed : {2}  ", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, ProcessingQueue));
                swQueueProcess.Stop();
                // commandType stays empty when nothing was dequeued, so the timing line is written
                // only for real commands.
                if (commandType != string.Empty)
                {
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, string.Format("{0} - {1} - {2} - Elapsed Time:{3} - GUID : {4}", DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), Address, commandType, swQueueProcess.ElapsedMilliseconds, queueProcessID));
                }
            }
        }

        internal void QueueCommand(ISCommand cmd)
        {
            try
            {
                lock (_commandListLock)
                {
                    // A command queued while disconnected is dropped without notice.
                    if (this.Connected)
                    {
                        _commandQueue.Enqueue(cmd);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, ex);
            }
        }

        /// <summary>
        /// _attemptingRealtimeConnect stops overlapping connect attempts. It is cleared when each
        /// attempt ends, whether or not a connect was tried, and in the catch block.
        /// </summary>
        private void StartRealtimePolling()
        {
            Stopwatch spStartRealTimePolling = new Stopwatch();
            spStartRealTimePolling.Start();

            try
            {
                lock (this._realtimeEventParserObject)
                {
                    if (!this._attemptingRealtimeConnect)
                    {
                        this._attemptingRealtimeConnect = true;
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - StartRealtimePolling()");

                        // Connects only when the parser reports status 1 and both credentials are
                        // non-empty. Otherwise _reconnectRealtime stays set and the next
                        // successful poll tries again.
                        if (this._eventParser.Status == 1 && this._eventParser.MediaPassword != string.Empty && this._eventParser.MediaUsername != string.Empty)
                        {
                            buffer = null;
                            // Connect fills the cookie ID, the stream count and the buffer through
                            // out parameters.
                            _eventParser.Connect(out _cookieID, out _numStreams, out buffer);

                            if (_lastEventDate == DateTime.MinValue)
                            {
                                // Read once per instance. An empty value falls back to 1/1/2000,
                                // and both strings go through DateTime.Parse with the current
                                // culture, reading back the format ParseRealtimeEvents writes.
                                string lastEvent = _iniFile.IniReadValue("EventDate", this.Address);
                                _lastEventDate = (lastEvent == string.Empty) ? DateTime.Parse("1/1/2000 00:00:00") : DateTime.Parse(lastEvent);
                            }

                            _eventParser.Start();

                            // Cleared only after Start returns, so a throw from Connect or Start
                            // leaves the restart pending.
                            this._reconnectRealtime = false;
                        }
                        this._attemptingRealtimeConnect = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, ex);
                // A failed connect drops the controller to disconnected, so the next good poll
                // adds a reconnect result and flags another restart.
                this._attemptingRealtimeConnect = false;
                this.Connected = false;
                this._readyForCommands = false;
            }
            spStartRealTimePolling.Stop();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - StartRealtimePolling() Elapsed Time:" + spStartRealTimePolling.ElapsedMilliseconds.ToString());
        }

        private void StopRealtimePolling()
        {
            lock (this._realtimeEventParserObject)
            {
                try
                {
                    // Stop and Disconnect run only when the parser reports status 2, in that
                    // order. Errors are logged, not rethrown, so callers carry on.
                    if (_eventParser.Status == 2)
                    {
                        _eventParser.Stop();
                        _eventParser.Disconnect();
                    }
                }
                catch (Exception ex)
                {
                    Logger.Instance.LogException(ISLoggingLevel.Minimal, "Controller " + this.ControllerID.ToString(), "StopRealtimePolling()", ex);
                }
            }
        }

        protected void GetSystemDateTime()
        {
            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + this.Address + " - GetSystemDateTime()");

            try
            {
                String response = string.Empty;
                HttpWebRequest wrGETURL;
                // SSL changes only the scheme; host, port and path stay the same.
                if (!SSL)
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("http://{0}:{1}/axis-cgi/date.cgi?action=get", Address, Port));
                else
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("https://{0}:{1}/axis-cgi/date.cgi?action=get", Address, Port));

                // The five-second limits matter because this request runs while ProcessQueues
                // holds _systemTimeObject.
                wrGETURL.Timeout = 5000;
                wrGETURL.ReadWriteTimeout = 5000;
                wrGETURL.Credentials = new NetworkCredential(this.Username, this._securePassword);
                wrGETURL.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(this.BindIPEndpointCallback);
                // A lease timeout of 0 together with KeepAlive off makes each poll open a new
                // connection instead of reusing an old socket.
                wrGETURL.ServicePoint.ConnectionLeaseTimeout = 0;
                wrGETURL.KeepAlive = false;

                using (HttpWebResponse response1 = (HttpWebResponse)wrGETURL.GetResponse())
                {
                    using (var stream = response1.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            response = sr.ReadToEnd();
                        }
                    }
                }

                // The body must be something DateTime.Parse accepts; an unparseable body throws
                // and counts as a missed heartbeat in the catch.
                if (response != string.Empty)
                {
                    DateTime serverTime = DateTime.Parse(response);
                
                    ISMessage message = new ISMessage();
                    message.ControllerID = ControllerID;
                    message.CommandType = ISCommandType.GetSystemTime;
                    message.IPAddress = Address;
                    message.PointType = ISPoint.Controller;
                    // Results are pipe-separated: code, time, controller ID, point kind, then
                    // empty fields.
                    message.results.Add(Guid.NewGuid().ToString(), "SE009|" + serverTime.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + ControllerID.ToString() + "|CONTROLLER|||");

                    // The first good poll after a disconnect adds a second result to the same
                    // message and forces a realtime restart.
                    if (!Connected)
                    {
                        message.results.Add(Guid.NewGuid().ToString(), "PO001|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + ControllerID.ToString() + "|CONTROLLER|||");
                        this.Connected = true;
                        _reconnectRealtime = true;
                    }

                    EventAvailable(this, new ISMessageArgs() { message = message });

                    if (this._reconnectRealtime)
                    {
                        // Stop runs before Start so any existing stream is torn down first.
                        this.StopRealtimePolling();
                        this.StartRealtimePolling();
                        _readyForCommands = true;
                    }

                    // Only a non-empty, parsed reply resets the miss count; an empty body or any
                    // exception adds one.
                    this._missedHeartbeat = 0;
                }
                else
                    _missedHeartbeat++;
            }
            catch(Exception ex)
            {
                _missedHeartbeat++;
                Logger.Instance.LogException(ISLoggingLevel.Minimal, "Controller " + this.ControllerID.ToString() + " - Address " + this.Address, "GetSystemDateTime()", ex);
            }
            finally
            {
                lock (this._systemTimeObject)
                {
                    // Setting these in finally spaces the next poll a full interval after this one
                    // ends, whether it succeeded or failed.
                    this._dateRequested = false;
                    this._lastSystemTimeRequest = DateTime.Now;
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.VeryVerbose, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - A8004 LastSystemTimeRequest Set() - DateRequested : " + _dateRequested.ToString() + " _lastSystemTimeRequest : " + _lastSystemTimeRequest.ToString("MMM dd, yyyy HH:mm:ss:fff"));
                }
            }

            stopwatch.Stop();
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + this.Address + " - GetSystemDateTime() Elapsed Time:" + stopwatch.ElapsedMilliseconds.ToString());
        }

        internal void SetSystemDateTime(string timeZone, bool adjustDST)
        {
            try
            {
                // The zone name becomes a POSIX TZ string, and it is URL-encoded because
                // characters such as commas, slashes or plus signs would otherwise break the
                // query.
                string posix = System.Web.HttpUtility.UrlEncode(ISTimeZone.Instance.GetPOSIXString(timeZone));
                String response = string.Empty;

                //adjust time zone
                HttpWebRequest wrGETURL;
                // Three requests run in order: time zone, then sync source and DST, then the date.
                // One try covers all three, so a failure stops the later ones while the earlier
                // settings stay applied.
                if (!SSL)
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.POSIXTimeZone={2}", Address, Port, posix));
                else
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.POSIXTimeZone={2}", Address, Port, posix));

                // These requests set no timeouts, so the HttpWebRequest defaults apply.
                wrGETURL.Credentials = new NetworkCredential(this.Username, this._securePassword);
                wrGETURL.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(this.BindIPEndpointCallback);

                using (WebResponse response1 = wrGETURL.GetResponse())
                {
                    using (var stream = response1.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            response = sr.ReadToEnd();
                        }
                    }
                }

                //adjust DST
                if (!SSL)
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("http://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.SyncSource={2}&root.Time.DST.Enabled={3}", Address, Port, "None",adjustDST?"yes":"no"));
                else
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("https://{0}:{1}/axis-cgi/param.cgi?action=update&root.Time.SyncSource={2}&root.Time.DST.Enabled={3}", Address, Port, "None", adjustDST ? "yes" : "no"));

                wrGETURL.Credentials = new NetworkCredential(this.Username, this._securePassword);
                wrGETURL.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(this.BindIPEndpointCallback);

                using (WebResponse response1 = wrGETURL.GetResponse())
                {
                    using (var stream = response1.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            response = sr.ReadToEnd();
                        }
                    }
                }

                //get the current date
                DateTime currentTime = ISTimeZone.Instance.GetDateTimeNow(timeZone, adjustDST);

                //set the current date
                if (!SSL)
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("http://{0}:{1}/axis-cgi/date.cgi?action=set&year={2}&month={3}&day={4}&hour={5}&minute={6}&second={7}", Address, Port, currentTime.Year, currentTime.Month, currentTime.Day, currentTime.Hour, currentTime.Minute, currentTime.Second));
                else
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("https://{0}:{1}/axis-cgi/date.cgi?action=set&year={2}&month={3}&day={4}&hour={5}&minute={6}&second={7}", Address, Port, currentTime.Year, currentTime.Month, currentTime.Day, currentTime.Hour, currentTime.Minute, currentTime.Second));

                // The date is the current time in timeZone with DST as requested, computed just
                // before this request and sent to the second.
                wrGETURL.Credentials = new NetworkCredential(this.Username, this._securePassword);
                wrGETURL.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(this.BindIPEndpointCallback);

                using (WebResponse response1 = wrGETURL.GetResponse())
                {
                    using (var stream = response1.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            response = sr.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, ex);
            }
        }

        private void ConnectRealtimeAudio()
        {
        }

        internal void PulseRelay(ushort relay, uint seconds)
        {
            try
            {
                string response = string.Empty;
                // The relay number is offset by 5 and the duration is sent in milliseconds.
                // Example: relay 1 for 3 seconds gives action=6:/3000\. A relay above 65530 wraps
                // in ushort arithmetic, and seconds above 4294967 wrap in the uint multiply.
                relay += 5;
                HttpWebRequest wrGETURL;
                if (!SSL)
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("http://{0}:{1}/axis-cgi/io/port.cgi?action={2}:/{3}\\", Address, Port, relay, seconds * 1000));
                else
                    wrGETURL = (HttpWebRequest)WebRequest.Create(String.Format("https://{0}:{1}/axis-cgi/io/port.cgi?action={2}:/{3}\\", Address, Port, relay, seconds * 1000));

                wrGETURL.Credentials = new NetworkCredential(this.Username, this._securePassword);
                wrGETURL.ServicePoint.BindIPEndPointDelegate = new BindIPEndPoint(this.BindIPEndpointCallback);

                using (WebResponse response1 = wrGETURL.GetResponse())
                {
                    using (var stream = response1.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            response = sr.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, ex);
            }
        }

        private void ParseRealtimeEvents(IEnumerable<XElement> nodesToWalk, XmlNamespaceManager nsMgr)
        {
            try
            {
                // One message collects the results of every notification in the batch and is
                // raised once at the end.
                DateTime lastEventDate = DateTime.MinValue;
                Dictionary<string, string> parameters = new Dictionary<string, string>();

                ISMessage message = new ISMessage();
                message.ControllerID = ControllerID;
                message.CommandType = ISCommandType.RealtimeMessageAvailable;
                message.IPAddress = Address;
                message.PointType = ISPoint.Controller;

                foreach (XElement callType in nodesToWalk)
                {
                    // Each notification starts with a cleared dictionary and date, so nothing
                    // carries over from the previous one.
                    lastEventDate = DateTime.MinValue;
                    parameters.Clear();
                    string eventTopic = string.Empty;
                    string eventType = string.Empty;

                    //determine the event type
                    XElement topic = callType.XPathSelectElement(".//wsnt:Topic", nsMgr);
                    // A notification without a topic gets an empty string, matches no case below
                    // and adds nothing.
                    eventTopic = topic == null ? string.Empty : topic.Value;

                    // A tt:Message with a UtcTime attribute is required, since a missing one
                    // throws and aborts the batch. An unparseable value leaves lastEventDate at
                    // DateTime.MinValue.
                    DateTime.TryParse(callType.XPathSelectElement(".//tt:Message", nsMgr).Attribute("UtcTime").Value, out lastEventDate);
                    string timestamp = lastEventDate.ToString("MMM dd, yyyy  HH:mm:ss");

                    // SimpleItem pairs are read only for topics containing one of these
                    // substrings. A repeated Name makes Dictionary.Add throw, which ends the whole
                    // batch through the catch below.
                    if (eventTopic.Contains("AccessControl") || eventTopic.Contains("Door") || eventTopic.Contains("Device") || eventTopic.Contains("Call"))
                    {
                        foreach (XElement parameter in callType.XPathSelectElements(".//tt:SimpleItem", nsMgr))
                        {
                            parameters.Add(parameter.Attribute("Name").Value, parameter.Attribute("Value").Value);
                        }
                    }

                    // Topics must match exactly, prefixes included; a missing expected key throws
                    // KeyNotFoundException and the batch is dropped.
                    switch (eventTopic)
                    {
                        case "tns1:Device/tnsaxis:IO/Port":
                            // continue moves to the next notification, not just out of the switch.
                            if (parameters["port"] == "-1")
                                continue;

                            if (parameters["state"] == "0")
                                eventType = "IO001";	//input status
                            else
                                eventType = "IO002";	//input status

                            // Example: port 1 with state 1 gives IO002|<time>|<controller
                            // ID>|IO|1|1.
                            message.results.Add(Guid.NewGuid().ToString(), eventType + "|" + timestamp + "|" + ControllerID.ToString() + "|IO|" + parameters["port"] + "|" + parameters["state"]);
                            break;
                        case "tnsaxis:Call/State":
                            // Any other CallState leaves eventType empty and adds nothing.
                            if (parameters["CallState"] == "Calling")
                                eventType = "SE101"; //Call_State_Calling

                            if (parameters["CallState"] == "Active")
                                eventType = "SE102"; //Call_State_Active

                            if (eventType != string.Empty)
                                message.results.Add(Guid.NewGuid().ToString(), eventType + "|" + timestamp + "|" + ControllerID.ToString() + "||||||");
                            break;
                        case "tnsaxis:Call/StateChange":
                            // A Reason other than these three adds nothing.
                            if (parameters["Reason"] == "NoAnswer")
                                eventType = "SE103"; //Call_State_Ended_NoAnswer

                            if (parameters["Reason"] == "Terminated")
                                eventType = "SE104";  //Call_State_Ended_Terminated

                            if (parameters["Reason"] == "AcceptedByRemote")
                                eventType = "SE105";  //Call_State_Ended_Accepted

                            if (eventType != string.Empty)
                                message.results.Add(Guid.NewGuid().ToString(), eventType + "|" + timestamp + "|" + ControllerID.ToString() + "||||||");
                            break;
                    }
                }

                // The event needs at least one result, but the date below is saved either way.
                if (message.results.Count > 0)
                    EventAvailable(this, new ISMessageArgs() { message = message });

                // The saved date comes from the last notification in the batch and is written in a
                // format DateTime.Parse reads back in StartRealtimePolling.
                this._lastEventDate = lastEventDate;
                _iniFile.IniWriteValue("EventDate", Address, this._lastEventDate.ToString("MMM dd, yyyy  HH:mm:ss"));
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Minimal, ex);
            }
        }

        protected void FinishedProcessingSystemDateTime(IAsyncResult ar)
        {
            try
            {
                // The ProcessSystemDate delegate is expected in AsyncState, and EndInvoke
                // completes that invocation. An exception from the worker, or a wrong AsyncState,
                // is swallowed.
                ProcessSystemDate worker = (ProcessSystemDate)ar.AsyncState;
                worker.EndInvoke(ar);
            }
            catch
            {
            }
        }

        internal bool NeedsProcessQueue()
        {
            bool proccess = false;

            // The locks nest with _systemTimeObject outside _commandListLock; any new code that
            // takes both must keep this order.
            lock (this._systemTimeObject)
            {
                lock (this._commandListLock)
                {
                    // True when no pass is running and either commands are waiting while connected
                    // and ready, or a poll is due. Example: the last poll ended at 12:00:00, it is
                    // now 12:00:11 and nothing is in flight, so the result is true even with an
                    // empty queue.
                    proccess = !base.ProcessingQueue && ((this._commandQueue.Any() && this.Connected && this._readyForCommands) || (this._lastSystemTimeRequest.AddSeconds(SYTEM_HEARTBEAT_INTERVAL) < DateTime.Now && !this._dateRequested));
                }
            }

            return proccess;
        }
    }
}
