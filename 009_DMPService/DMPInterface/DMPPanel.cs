/*
 * Keeps one TCP session to a DMP panel on its own background thread and turns the panel's lines
 * into ISMessage events. Connect starts Run, which opens the socket, sends the log-on line and
 * feeds each line it reads to Parse until the stream ends or fails. Commands arrive through
 * QueueCommand and are written only while _online, which becomes true when the panel accepts the
 * log-on, so _writer exists by then. Disconnect sets _closing and closes the socket, which ends
 * the read loop.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;

namespace DMPInterface
{
    /// <summary>
    /// One DMP panel over TCP. Both ways every message is one ASCII line ending in CR:
    /// the panel answers the log-on line !I&lt;account&gt;,&lt;passcode&gt; with
    /// +I&lt;serial&gt;,&lt;model&gt;,&lt;firmware&gt; (or -I), acknowledges each command line
    /// (!C arm, !O disarm, !Q output, !X/!Y bypass/unbypass, !T clock) with +&lt;letter&gt;...,
    /// and reports changes as *A&lt;aa&gt;,Y|N (area armed/disarmed), *Z&lt;zzz&gt;,S|N
    /// (zone tripped/normal), *B&lt;zzz&gt; (zone bypassed) and *Q&lt;ooo&gt;,1|0 (output on/off).
    /// Each becomes an ISMessage result "Code|date|area|node|option|old" for the service; a zone
    /// change is an input state event, IO002 (on) or IO001 (normal), as IS2000_Library's Update_State reads them.
    /// </summary>
    public class DMPPanel : Controller
    {
        private readonly int _port;
        private readonly string _account;
        private readonly string _password;
        private TcpClient _tcp;
        private StreamWriter _writer;
        private Thread _reader;
        /// <summary>
        /// These flags are written by the reader thread and read by the manager's timer thread,
        /// hence volatile.
        /// </summary>
        private volatile bool _online;
        private volatile bool _closing;

        public DMPPanel(uint controllerID, string ipAddress, int port, string account, string password)
        {
            ControllerID = controllerID;
            Address = ipAddress;
            _port = port;
            _account = account ?? "";
            _password = password ?? "";
        }

        public bool Online { get { return _online; } }

        public override void Connect()
        {
            _closing = false;
            _reader = new Thread(Run) { IsBackground = true, Name = "DMP panel " + ControllerID };
            _reader.Start();
        }

        public override void Disconnect()
        {
            _closing = true;
            // Closing the client makes the blocking read in Run return or throw; errors from the
            // close itself are ignored.
            try { if (_tcp != null) _tcp.Close(); } catch (Exception) { }
        }

        public void QueueCommand(ISCommand cmd)
        {
            lock (_commandListLock)
            {
                _commandQueue.Enqueue(cmd);
            }
        }

        public override bool NeedsProcessQueue()
        {
            lock (_commandListLock)
            {
                // Commands for a panel that is offline stay queued until the log-on succeeds.
                return _online && _commandQueue.Count > 0;
            }
        }

        public override void ProcessQueues()
        {
            while (_online)
            {
                ISCommand cmd;
                lock (_commandListLock)
                {
                    if (_commandQueue.Count == 0) return;
                    // Each command leaves the queue before it is written, so one whose write fails
                    // is only logged by Send and not retried.
                    cmd = _commandQueue.Dequeue();
                }
                SendCommand(cmd);
            }
        }

        protected override void SendCommand(ISCommand cmd)
        {
            Send((string)cmd.Parameters["Line"]);
        }

        protected override void ResendCommand()
        {
        }

        private void Send(string line)
        {
            try
            {
                lock (_syncLock)
                {
                    // _syncLock keeps lines written from different threads from interleaving; each
                    // ends in CR only and goes out as ASCII.
                    _writer.Write(line + "\r");
                    _writer.Flush();
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, "DMP " + ControllerID + " sent " + line);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        private void Run()
        {
            try
            {
                _tcp = new TcpClient();
                _tcp.Connect(Address, _port);
                var stream = _tcp.GetStream();
                _writer = new StreamWriter(stream, Encoding.ASCII);
                Send("!I" + _account + "," + _password);
                var line = new StringBuilder();
                int b;
                while ((b = stream.ReadByte()) >= 0)
                {
                    // CR and LF both end a line and empty lines are skipped, so a CR LF pair
                    // yields one line; ReadByte returns -1 when the panel closes the connection,
                    // which ends the loop.
                    if (b != '\r' && b != '\n') { line.Append((char)b); continue; }
                    if (line.Length > 0) Parse(line.ToString().Trim());
                    line.Clear();
                }
            }
            catch (Exception ex)
            {
                // Errors are logged only when the connection was not closed through Disconnect.
                if (!_closing) Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, "DMP " + ControllerID + ": " + ex.Message);
            }
            // An offline event follows any end not asked for, and a requested one only if the
            // panel was online, so removing a panel that never logged on raises none.
            if (!_closing || _online) ControllerOfflineMessage();
        }

        /// <summary>
        /// Turns one line from the panel into events; acknowledgements and unknown lines are only
        /// logged.
        /// </summary>
        public void Parse(string line)
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.DEBUG, "DMP " + ControllerID + " received " + line);
            // Lines shorter than two characters are ignored; body drops the two-character prefix
            // and its comma fields go into f.
            if (line.Length < 2) return;
            string body = line.Substring(2);
            string[] f = body.Split(',');
            string state = f.Length > 1 ? f[1] : "";
            if (line.StartsWith("+I"))
            {
                ControllerOnlineMessage();
                // +IS,M,F puts S, M and F in f[0], f[1] and f[2] and raises SE007|now|id|S|M||F,
                // after the PO001 online event.
                Raise(string.Format("SE007|{0}|{1}|{2}|{3}||{4}", Now(), ControllerID, f[0], Field(f, 1), Field(f, 2)));
            }
            else if (line.StartsWith("-I"))
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, "DMP " + ControllerID + ": log-on refused");
                // Closing the socket ends the read loop in Run, which then raises the offline
                // event.
                _tcp.Close();
            }
            else if (line[0] == '*')
            {
                // Number drops leading zeros from a numeric field: *Z012,S gives node 12 and
                // IO002|now|0|12|||, and any state other than S gives IO001.
                string n = Number(f[0]);
                switch (line[1])
                {
                    case 'A': Raise(Event(state == "Y" ? "SA001" : "SA002", n)); break;
                    case 'Z': Raise(Event(state == "S" ? "IO002" : "IO001", n)); break;
                    // Bypass results carry only the zone, with empty time and area fields.
                    case 'B': Raise(string.Format("BypassedPoint|{0}|||||", n)); break;
                    case 'Q': Raise(Event(state == "1" ? "OO002" : "OO001", n)); break;
                }
            }
        }

        private string Event(string code, string node)
        {
            // The area field is always 0; node holds the area, zone or output number.
            return string.Format("{0}|{1}|0|{2}|||", code, Now(), node);
        }

        private static string Number(string s)
        {
            int n;
            return int.TryParse(s, out n) ? n.ToString() : s;
        }

        private static string Field(string[] f, int i)
        {
            return f.Length > i ? f[i] : "";
        }

        private static string Now()
        {
            // Times are local, formatted with the invariant culture as month abbreviation, day,
            // year and 24-hour time.
            return DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss", CultureInfo.InvariantCulture);
        }

        private void Raise(string result)
        {
            var msg = new ISMessage { ControllerID = ControllerID, IPAddress = Address, PointType = ISPoint.Controller };
            // Each result is the only entry of its own message, keyed by a fresh GUID.
            msg.results.Add(Guid.NewGuid().ToString(), result);
            OnEventAvailable(new ISMessageArgs { message = msg });
        }

        protected override void ControllerOnlineMessage()
        {
            _online = true;
            Raise(string.Format("PO001|{0}|{1}|{2}||", Now(), ControllerID, Address));
        }

        protected override void ControllerOfflineMessage()
        {
            _online = false;
            Raise(string.Format("PO003|{0}|{1}|{2}||", Now(), ControllerID, Address));
        }
    }
}
