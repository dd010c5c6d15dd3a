// Stand-in for a DMP alarm panel (a device): listens on 127.0.0.1:<port> and speaks the line
// protocol of 009's DMPInterface (ASCII lines ending in CR). It accepts the log-on !I<account>,<passcode>
// when the passcode matches, acknowledges each command with +<letter>..., keeps area/output/bypass
// state and reports each change as an event line (*A, *Q, *B, *Z). Lines typed on stdin (or given
// to Send) go to every connected client, e.g. "*Z005,S" for a tripped zone.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace DMPPanelStandIn
{
    public class Panel
    {
        private readonly TcpListener _listener;
        private readonly string _passcode;
        private readonly List<StreamWriter> _clients = new List<StreamWriter>();
        public readonly List<string> Received = new List<string>();
        public readonly Dictionary<string, string> Areas = new Dictionary<string, string>();

        public Panel(int port, string passcode)
        {
            _listener = new TcpListener(IPAddress.Loopback, port);
            _passcode = passcode ?? "";
        }

        public int Port { get { return ((IPEndPoint)_listener.LocalEndpoint).Port; } }

        public void Start()
        {
            _listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var c = _listener.AcceptTcpClient();
                        new Thread(() => Serve(c)) { IsBackground = true }.Start();
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            _listener.Stop();
            lock (_clients) foreach (var w in _clients) try { w.BaseStream.Close(); } catch (Exception) { }
        }

        public void Send(string line)
        {
            lock (_clients) foreach (var w in _clients) Write(w, line);
        }

        private static void Write(StreamWriter w, string line)
        {
            try { lock (w) { w.Write(line + "\r"); w.Flush(); } } catch (Exception) { }
        }

        private void Serve(TcpClient c)
        {
            var s = c.GetStream();
            var w = new StreamWriter(s, Encoding.ASCII);
            bool logged = false;
            try
            {
                var sb = new StringBuilder();
                int b;
                while ((b = s.ReadByte()) >= 0)
                {
                    if (b != '\r' && b != '\n') { sb.Append((char)b); continue; }
                    string line = sb.ToString().Trim();
                    sb.Clear();
                    if (line.Length < 2) continue;
                    lock (Received) Received.Add(line);
                    Console.WriteLine("<- " + line);
                    string body = line.Substring(2), n = body.Split(',')[0];
                    string flag = body.Contains(",") ? body.Substring(body.IndexOf(',') + 1) : "";
                    if (line.StartsWith("!I"))
                    {
                        logged = flag == _passcode;
                        Write(w, logged ? "+IST" + Port + ",StandIn,00105" : "-I");
                        if (logged) lock (_clients) _clients.Add(w);
                        continue;
                    }
                    if (!logged) { Write(w, "-" + line[1]); continue; }
                    switch (line.Substring(0, 2))
                    {
                        case "!C": Areas[n] = flag; Write(w, "+C" + n); Write(w, "*A" + n + ",Y"); break;
                        case "!O": Areas.Remove(n); Write(w, "+O" + n); Write(w, "*A" + n + ",N"); break;
                        case "!Q": Write(w, "+Q" + n); Write(w, "*Q" + n + "," + (flag == "O" ? "0" : "1")); break;
                        case "!X": Write(w, "+X" + n); Write(w, "*B" + n); break;
                        case "!Y": Write(w, "+Y" + n); Write(w, "*Z" + n + ",N"); break;
                        case "!T": Write(w, "+T"); break;
                        default: Write(w, "-" + line[1]); break;
                    }
                }
            }
            catch (Exception) { }
            lock (_clients) _clients.Remove(w);
            c.Close();
        }

        public static void Main(string[] args)
        {
            var p = new Panel(args.Length > 0 ? int.Parse(args[0]) : 7700, args.Length > 1 ? args[1] : "");
            p.Start();
            Console.WriteLine("DMP panel stand-in on 127.0.0.1:" + p.Port);
            string line;
            while ((line = Console.ReadLine()) != null) p.Send(line);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
