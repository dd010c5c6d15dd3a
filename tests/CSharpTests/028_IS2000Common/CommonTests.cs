/*
 * Exercises IS2000Common pieces one at a time: the logger and its level filter, INI and registry
 * settings, plain and TLS sockets framed by a NUL byte, disconnect detection, the Manager and
 * Controller base classes through a small pair of subclasses, digest-authenticated HTTP from
 * WebController, and the time zone, converter, schedule and image helpers. The socket tests pair
 * an ISTcpServer that echoes each NUL-terminated message with an ISSocket client and wait on
 * events with timeouts. In the pair test, the manager's 50 ms timer moves queued commands to their
 * controller's queue and starts ProcessQueues on a task. The controller raises an event for each
 * command it sends, and the manager relays that event to its own subscribers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using IS2000Common.Network;
using Xunit;

namespace CSharpTests.IS2000Common028
{
    // Tests of 028 on the settings that db/setup.sh writes (db/settings/028.txt: PerformanceLogging 7).
    public class CommonTests
    {
        [Fact]
        public void LoggerWritesTheConfiguredLevelsIntoTheLogFolder()
        {
            Logger log = Logger.Instance;
            // With the settings file's PerformanceLogging value, the enabled flags are expected to
            // be ERROR, CRITICAL and INFO, so DEBUG is filtered out.
            Assert.Equal(ISLoggingLevel.ERROR | ISLoggingLevel.CRITICAL | ISLoggingLevel.INFO, log.LogLevel);
            string tag = Guid.NewGuid().ToString("N");
            log.DriverName = "Test028";
            // The Warning line is expected in the file tagged [ERRO], as asserted below.
            log.LoggerWriteLine(ISLoggingLevel.Warning, "warn " + tag);
            log.LoggerWriteLine(ISLoggingLevel.DEBUG, "debug " + tag);
            log.LogException(ISLoggingLevel.ERROR, "10.0.0.9", "get " + tag, new WebException("refused", WebExceptionStatus.ProtocolError));
            // The log goes to LocalPath/Logs and is named after DriverName and today's date in
            // MM-dd-yyyy.
            string file = Path.Combine(log.LocalPath, "Logs", "Test028-GeneralLog-" + DateTime.Now.ToString("MM-dd-yyyy") + ".txt");
            string text;
            // FileShare.ReadWrite lets the test open the file while the logger may still hold it
            // open for writing.
            using (var s = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) text = new StreamReader(s).ReadToEnd();
            Assert.Contains("[ERRO] - warn " + tag, text);
            Assert.DoesNotContain("debug " + tag, text);
            // The exception's message follows the logged text after ' - '.
            Assert.Contains("get " + tag + " - refused", text);
        }

        [Fact]
        public void IniFileAndRegistrySettings()
        {
            var ini = new ISINIFile("test028.ini");
            ini.IniWriteValue("EventDate", "10.0.0.5", "1/2/2024 10:00:00");
            // A second instance reads the value back, so the value must have been written to the
            // file.
            Assert.Equal("1/2/2024 10:00:00", new ISINIFile("test028.ini").IniReadValue("EventDate", "10.0.0.5"));
            // A missing key reads as an empty string.
            Assert.Equal("", ini.IniReadValue("EventDate", "missing"));
            Assert.Equal(Logger.Instance.LocalPath, ServiceHelpers.GetRegistryValue("OS", "LocalPath"));
            Assert.Equal("7", ServiceHelpers.GetRegistryValue("OS", "PerformanceLogging"));
            // A missing section also reads as an empty string.
            Assert.Equal("", ServiceHelpers.GetRegistryValue("Missing028", "LocalPath"));
        }

        /// <summary>
        /// Runs one round trip on its own port. Returns all bytes the client received, or an empty
        /// string if no NUL-terminated reply arrived within 10 s.
        /// </summary>
        static string Exchange(bool tls, int port)
        {
            var server = new ISTcpServer { ListenPort = port, SSLEnabled = tls,
                CertificatePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../028_IS2000Common/server.pfx") };
            server.NewConnection += (s, e) =>
            {
                ISSocket peer = e.socket;
                peer.DataAvailable += o =>
                {
                    List<byte> buf = peer.ReceivedDataBuffer;
                    // Messages end in a NUL byte; without one, the data stays buffered until the
                    // next read.
                    int end = buf.IndexOf(0);
                    if (end < 0) return;
                    // Drops the message and its terminator so that the next message starts at
                    // index 0.
                    peer.RemoveFromBuffer(0, end + 1);
                    peer.EnqueueAscii("ECHO " + Encoding.ASCII.GetString(buf.ToArray(), 0, end) + "\0");
                };
                Thread.Sleep(300); // the server's TLS handshake runs asynchronously
                // Reading begins only after the handler is attached, so the first message already
                // reaches it.
                peer.BeginRead();
            };
            server.Start();
            var reply = new ManualResetEvent(false);
            // The certificate callback accepts any server certificate, so the test's own pfx is
            // accepted.
            var client = new ISSocket { HostName = "127.0.0.1", Port = port, SSLEnabled = tls, CertCallback = (a, b, c, d) => true };
            // Signals once any NUL byte has arrived, which marks a complete reply.
            client.DataAvailable += o => { if (client.ReceivedDataBuffer.Contains(0)) reply.Set(); };
            // Sends only once the connection is up.
            client.ConnectedEvent += o => client.EnqueueAscii("HELLO|1\0");
            client.BeginConnect();
            bool got = reply.WaitOne(10000);
            string text = got ? Encoding.ASCII.GetString(client.ReceivedDataBuffer.ToArray()) : "";
            client.Close();
            server.Stop();
            return text;
        }

        [Fact]
        public void SocketsExchangeFramedMessages()
        {
            // The plain and TLS runs use separate ports, and both must echo the same bytes,
            // terminator included.
            Assert.Equal("ECHO HELLO|1\0", Exchange(false, 47811));
            Assert.Equal("ECHO HELLO|1\0", Exchange(true, 47812));
        }

        [Fact]
        public void TlsSocketSendsNothingPlainBeforeItsTlsStream()
        {
            var listener = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 47814);
            listener.Start();
            // No BeginConnect is called here; AcceptTcpClient below blocks until this socket
            // connects.
            var client = new ISSocket("127.0.0.1", 47814) { SSLEnabled = true };
            using (var peer = listener.AcceptTcpClient())
            {
                client.Enqueue(new byte[] { 0x42, 0x01, 0x62 });
                // Waits 1 s for the peer to become readable. False means no bytes arrived and the
                // connection is still open, so the enqueued bytes did not go out in plain form.
                Assert.False(peer.Client.Poll(1000000, System.Net.Sockets.SelectMode.SelectRead));
            }
            client.Close();
            listener.Stop();
        }

        [Fact]
        public void SocketReportsAPeerThatClosesTheConnection()
        {
            var server = new ISTcpServer { ListenPort = 47813 };
            // Every accepted connection is closed at once.
            server.NewConnection += (s, e) => e.socket.Connection.Close();
            server.Start();
            var gone = new ManualResetEvent(false);
            var client = new ISSocket { HostName = "127.0.0.1", Port = 47813 };
            client.DisconnectedEvent += o => gone.Set();
            client.BeginConnect();
            bool got = gone.WaitOne(5000);
            client.Close();
            server.Stop();
            // Asserted after cleanup, so the server is stopped even when the event never came.
            Assert.True(got);
        }

        // A driver's shape (as 024/032 subclass the bases): the manager's timer hands queued commands to their
        // controller, the controller sends them and raises an event that the manager relays.
        class PairController : Controller
        {
            public PairController(uint id) { ControllerID = id; Address = "127.0.0.1"; }
            /// <summary>
            /// Uses the same _commandListLock as NeedsProcessQueue and ProcessQueues, since the
            /// timer thread and the task both touch the queue.
            /// </summary>
            public void QueueCommand(ISCommand cmd) { lock (_commandListLock) _commandQueue.Enqueue(cmd); }
            /// <summary>
            /// Returns false while a ProcessQueues run is under way, so the timer does not start a
            /// second one.
            /// </summary>
            public override bool NeedsProcessQueue() { lock (_commandListLock) return _commandQueue.Count > 0 && !ProcessingQueue; }
            /// <summary>
            /// Sends at most one command per run; any others wait for later timer ticks.
            /// </summary>
            public override void ProcessQueues()
            {
                ProcessingQueue = true;
                ISCommand cmd;
                lock (_commandListLock) cmd = _commandQueue.Count > 0 ? _commandQueue.Dequeue() : null;
                if (cmd != null) SendCommand(cmd);
                ProcessingQueue = false;
            }
            protected override void SendCommand(ISCommand cmd)
            {
                // The result text names the command type and point, e.g.
                // 'SENT|MomentaryUnlockDoor|2'.
                var m = new ISMessage { ControllerID = ControllerID, CommandType = cmd.CommandType, IPAddress = Address };
                m.results.Add("event0", "SENT|" + cmd.CommandType + "|" + cmd.PointID);
                // Reaches the manager's AddResponseToQueue, which AddController subscribed.
                OnEventAvailable(new ISMessageArgs { message = m });
            }
            public override void Connect() { }
            public override void Disconnect() { }
            protected override void ResendCommand() { }
            protected override void ControllerOnlineMessage() { }
            protected override void ControllerOfflineMessage() { }
        }

        class PairManager : Manager
        {
            /// <summary>
            /// The timer runs CommandWatcher at once and then every 50 ms until Stop disposes it.
            /// </summary>
            public override void Start() { running = true; commandPollerCallback = CommandWatcher; _commandPollTimer = new Timer(commandPollerCallback, null, 0, 50); }
            public override void Stop() { running = false; _commandPollTimer.Dispose(); }
            public override void Pause() { }
            public override void Resume() { }
            public override bool AddController(string ipAddress, int port, uint controllerID)
            {
                var c = new PairController(controllerID);
                // Routes the controller's events into the manager, which raises them again as its
                // own.
                c.EventAvailable += AddResponseToQueue;
                lock (_controllerLock) _controllers.Add(controllerID, c);
                return true;
            }
            public override bool RemoveController(uint controllerID) { lock (_controllerLock) return _controllers.Remove(controllerID); }
            public void Queue(ISCommand cmd) { lock (_commandLock) _commandQueue.Enqueue(cmd); }
            protected override void CommandWatcher()
            {
                lock (_commandLock)
                    while (_commandQueue.Count > 0) { ISCommand cmd = _commandQueue.Dequeue(); ((PairController)_controllers[cmd.ControllerID]).QueueCommand(cmd); }
                // Takes a copy of the controllers before iterating.
                foreach (Controller c in _controllers.Values.ToList())
                    if (c.NeedsProcessQueue()) Task.Factory.StartNew(c.ProcessQueues);
            }
            protected override void FinishedProcessingQueue(IAsyncResult ar) { }
        }

        [Fact]
        public void ManagerMovesQueuedCommandsToTheControllerAndEventsBack()
        {
            var manager = new PairManager();
            object sender = null; ISMessage got = null;
            var seen = new ManualResetEvent(false);
            manager.EventAvailable += (s, e) => { sender = s; got = e.message; seen.Set(); };
            // Added before Start, so the first tick already finds controller 28001.
            manager.AddController("127.0.0.1", 0, 28001);
            manager.Start();
            // Controller 28001 and point 2, which the assertions below read back.
            manager.Queue(new ISCommand(28001, 2) { CommandType = ISCommandType.MomentaryUnlockDoor });
            bool arrived = seen.WaitOne(5000);
            manager.Stop();
            Assert.True(arrived);
            // The relayed event's sender is the manager, not the controller.
            Assert.Same(manager, sender);
            Assert.Equal(28001u, got.ControllerID);
            Assert.Equal("SENT|" + ISCommandType.MomentaryUnlockDoor + "|2", got.results["event0"]);
        }

        class DigestController : WebController
        {
            public DigestController(string address, int port) { Address = address; Port = port; Username = "root"; Password = "pass"; }
            /// <summary>
            /// Fetches the URL through the base class's ChilKatHttp and returns the response text.
            /// </summary>
            public string Get(string url) { return ChilKatHttp("test", url, 5, 5); }
        }

        /// <summary>
        /// Lower-case hex MD5 of the ASCII bytes, the form digest authentication uses.
        /// </summary>
        static string Md5(string s) { return string.Concat(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(s)).Select(b => b.ToString("x2"))); }

        [Fact]
        public void WebControllerGetsWithDigestAuthentication()
        {
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:47813/");
            listener.Start();
            string seen = null;
            var t = new Thread(() =>
            {
                // Serves at most two requests: the first, unauthenticated one gets the challenge,
                // and the second must carry a valid digest.
                for (int i = 0; i < 2; i++)
                {
                    var ctx = listener.GetContext();
                    string auth = ctx.Request.Headers["Authorization"] ?? "";
                    // Splits the Authorization header into name/value pairs at commas and the
                    // first '='. It also drops 'Digest ' from the first name and strips quotes
                    // from the values.
                    var f = auth.Split(',').Select(x => x.Trim().Split(new[] { '=' }, 2)).Where(x => x.Length == 2)
                        .ToDictionary(x => x[0].Replace("Digest ", "").Trim(), x => x[1].Trim('"'));
                    string body = "";
                    if (f.ContainsKey("response"))
                    {
                        // HA1 hashes the user, realm and password; HA2 hashes the method and uri.
                        string ha1 = Md5("root:cam:pass"), ha2 = Md5("GET:" + f["uri"]);
                        // With qop, the response hashes HA1, nonce n1, nc, cnonce, qop and HA2;
                        // without qop it hashes only HA1, the nonce and HA2.
                        string expect = f.ContainsKey("qop") ? Md5(ha1 + ":n1:" + f["nc"] + ":" + f["cnonce"] + ":" + f["qop"] + ":" + ha2) : Md5(ha1 + ":n1:" + ha2);
                        if (expect == f["response"]) { body = "root.Time.POSIXTimeZone=EST5EDT"; seen = ctx.Request.Url.PathAndQuery; }
                    }
                    if (body == "")
                    {
                        // A missing or wrong digest gets a 401 with a challenge giving realm cam,
                        // nonce n1 and qop auth.
                        ctx.Response.StatusCode = 401;
                        ctx.Response.AddHeader("WWW-Authenticate", "Digest realm=\"cam\", nonce=\"n1\", qop=\"auth\"");
                    }
                    var b = Encoding.ASCII.GetBytes(body);
                    ctx.Response.OutputStream.Write(b, 0, b.Length);
                    ctx.Response.Close();
                    if (body != "") break;
                }
            });
            t.Start();
            string got = new DigestController("127.0.0.1", 47813).Get("http://127.0.0.1:47813/axis-cgi/param.cgi?action=list");
            // Waits only a bounded time, so a stuck listener cannot hang the test.
            t.Join(5000);
            listener.Stop();
            Assert.Equal("root.Time.POSIXTimeZone=EST5EDT", got);
            // The request's path and query must reach the server unchanged.
            Assert.Equal("/axis-cgi/param.cgi?action=list", seen);
        }

        [Fact]
        public void TimeZonesConvertersSchedulesAndImages()
        {
            ISTimeZone tz = ISTimeZone.Instance;
            string posix = tz.GetPOSIXString("Eastern Standard Time");
            Assert.Equal("EST5EDT,M3.2.0,M11.1.0", posix);
            var july = new DateTime(2024, 7, 1, 12, 0, 0, DateTimeKind.Utc);
            // Eastern time observes DST in July: the true flag gives UTC−4 and false gives UTC−5.
            Assert.Equal(july.AddHours(-4).ToString("MMM dd, yyyy  HH:mm:ss"), tz.UtcToLocalPosix(posix, july, true));
            Assert.Equal(july.AddHours(-5).ToString("MMM dd, yyyy  HH:mm:ss"), tz.UtcToLocalPosix(posix, july, false));
            var sydneyJuly = tz.UtcToLocalPosix(tz.GetPOSIXString("AUS Eastern Standard Time"), july, true);
            // July is winter in Sydney, so the result is UTC+10 even with the flag set.
            Assert.Equal(july.AddHours(10).ToString("MMM dd, yyyy  HH:mm:ss"), sydneyJuly);
            Assert.Equal("", tz.GetPOSIXString("No Such Zone"));

            // An odd-length string is read as if it had a leading zero, so 'ABC' gives 0x0A, 0xBC.
            Assert.Equal(new byte[] { 0x0A, 0xBC }, ISConverter.HexToByteArray("ABC"));
            // Binary 1000000000 is 512, written as four hex digits: 0200.
            Assert.Equal("0200", ISConverter.BinaryToHexString("1000000000"));
            Assert.Equal("255", ISConverter.BinaryToDecimalString("11111111"));

            var holiday = new SubtractiveSchedule { HolidayName = "New Year", ScheduleID = 3 };
            holiday.ScheduleItem.Add(new ScheduleItem { Start = new DateTime(2024, 1, 1), Stop = new DateTime(2024, 1, 2) });
            // A new instance is searched for, so this passes only if ScheduleItem compares by
            // value; IsOneTime is expected to default to false.
            Assert.Contains(new ScheduleItem { Start = new DateTime(2024, 1, 1), Stop = new DateTime(2024, 1, 2), IsOneTime = false }, holiday.ScheduleItem);
            var ts = new ISTimeSchedule { ScheduleID = 2 };
            ts.Interval1.StartTime = 800; ts.Interval1.StopTime = 1700; ts.Interval1.Monday = true;
            // The two intervals are separate objects, so setting Interval1 leaves Interval2
            // unchanged.
            Assert.True(ts.Interval1.Monday && !ts.Interval2.Monday);

            using (var photo = new Bitmap(400, 200))
            {
            photo.SetResolution(96, 96);
            using (Image scaled = global::IS2000Common.ISGraphics.ISImage.ScaleToFixedSize(photo, 300, 300))
            using (Image half = global::IS2000Common.ISGraphics.ISImage.ScaleByPercent(photo, 50))
            {
                // The output is exactly 300×300 even though the 400×200 source has a different
                // aspect.
                Assert.Equal(new Size(300, 300), scaled.Size);
                // 50 percent halves both sides, so 400×200 becomes 200×100.
                Assert.Equal(new Size(200, 100), half.Size);
            }
            }
        }
    }
}
