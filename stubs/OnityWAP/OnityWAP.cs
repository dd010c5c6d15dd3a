// Stand-in for a wireless access point (WAP) of hotel locks (a device; not rebuilt). Listens on 127.0.0.1:<port> and
// speaks the line protocol of 016_OnityService/OnityInterface: answers GETCONFIG with "CONFIG siteID=.. serial=.. locks=..",
// LOCKSTATUS with one "LOCK <id> ..." line per lock, LOCKINFO with "INFO <id> ...", AUDIT with its stored "AUDIT <id> ..."
// lines; keeps lock settings, users, modes and time as sent; OPEN adds an UNLOCK_CMD audit line. Every other command gets
// "OK <verb>". Lines typed on stdin (or given to Send) go to the host as they are.
// Usage: mono OnityWAP.exe [port=7001] [locks=1+2] [serial=WAP1] [site=1]; every received line is printed as "<< line".
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace OnityWAP
{
    public class WAPStandIn
    {
        readonly TcpListener listener;
        readonly List<StreamWriter> clients = new List<StreamWriter>();
        public readonly List<string> Received = new List<string>();
        public readonly Dictionary<string, string> Settings = new Dictionary<string, string>();   // lock -> SETTINGS line
        public readonly Dictionary<string, List<string>> Users = new Dictionary<string, List<string>>(); // lock -> badges
        public readonly Dictionary<string, string> Modes = new Dictionary<string, string>();
        public readonly Dictionary<string, List<string>> Audits = new Dictionary<string, List<string>>();
        public string Serial = "WAP1", Site = "1", Time = "";
        public string[] Locks = { "1" };
        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        public WAPStandIn(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void Stop() { listener.Stop(); lock (clients) foreach (var c in clients) c.BaseStream.Close(); }

        public void Send(string line) { lock (clients) foreach (var c in clients.ToList()) Write(c, line); }

        static void Write(StreamWriter w, string line) { try { lock (w) { w.Write(line + "\n"); w.Flush(); } } catch (IOException) { } }

        void Accept()
        {
            try
            {
                while (true)
                {
                    var c = listener.AcceptTcpClient();
                    new Thread(() => Serve(c)) { IsBackground = true }.Start();
                }
            }
            catch (Exception) { }
        }

        void Serve(TcpClient c)
        {
            var w = new StreamWriter(c.GetStream(), Encoding.ASCII);
            lock (clients) clients.Add(w);
            try
            {
                var r = new StreamReader(c.GetStream(), Encoding.ASCII);
                string line;
                while ((line = r.ReadLine()) != null)
                {
                    Console.WriteLine("<< " + line);
                    lock (Received) Received.Add(line);
                    foreach (var answer in Answer(line)) Write(w, answer);
                }
            }
            catch (IOException) { }
            lock (clients) clients.Remove(w);
        }

        static string Field(string line, string name)
        {
            var f = line.Split(' ').FirstOrDefault(p => p.StartsWith(name + "="));
            return f == null ? "" : f.Substring(name.Length + 1);
        }

        IEnumerable<string> Answer(string line)
        {
            var p = line.Split(' ');
            string verb = p[0], id = p.Length > 1 ? p[1] : "";
            lock (this)
                switch (verb)
                {
                    case "GETCONFIG": return new[] { "CONFIG siteID=" + Site + " serial=" + Serial + " locks=" + string.Join("+", Locks) };
                    case "LOCKSTATUS":
                        // Door, deadbolt and battery are fixed text here rather than read from a
                        // lock; the status is the last MODE sent for that lock, or Locked if none
                        // was sent.
                        return Locks.Select(l => "LOCK " + l + " status=" + (Modes.ContainsKey(l) ? Modes[l] : "Locked") + " door=Closed deadbolt=In battery=90");
                    case "LOCKINFO":
                        // Firmware, hardware and wlm are fixed values; the name is the lockName
                        // field of the last SETTINGS line stored for this lock, or empty.
                        return new[] { "INFO " + id + " name=" + (Settings.ContainsKey(id) ? Field(Settings[id], "lockName") : "") + " firmware=1.0 hardware=1 wlm=1" };
                    case "AUDIT": return Audits.ContainsKey(id) ? Audits[id].ToList() : new List<string>();
                    case "SETTINGS": Settings[id] = line; break;
                    case "USER": Get(Users, id).RemoveAll(b => b == Field(line, "badgeID")); Get(Users, id).Add(Field(line, "badgeID")); break;
                    case "DELETEUSERS": var gone = Field(line, "badges").Split('+'); Get(Users, id).RemoveAll(gone.Contains); break;
                    case "MODE": Modes[id] = Field(line, "mode"); break;
                    // The time is only stored, as the word after TIME, and nothing reads it; the
                    // audit line made for OPEN below uses the host's own clock.
                    case "TIME": Time = id; break;
                    case "OPEN":
                        var audit = "AUDIT " + id + " event=UNLOCK_CMD time=" + DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
                        Get(Audits, id).Add(audit);
                        return new[] { "OK OPEN", audit };
                }
            // SCHEDULE, HOLIDAY and AUTOSTEP are not kept at all, and they and USER get no answer
            // line.
            return verb == "USER" || verb == "SCHEDULE" || verb == "HOLIDAY" || verb == "AUTOSTEP" ? new string[0] : new[] { "OK " + verb };
        }

        static List<string> Get(Dictionary<string, List<string>> d, string k) { if (!d.ContainsKey(k)) d[k] = new List<string>(); return d[k]; }

        public static void Main(string[] args)
        {
            var a = args.Select(x => x.Split(new[] { '=' }, 2)).Where(x => x.Length == 2).ToDictionary(x => x[0], x => x[1]);
            var wap = new WAPStandIn(a.ContainsKey("port") ? int.Parse(a["port"]) : 7001);
            if (a.ContainsKey("locks")) wap.Locks = a["locks"].Split('+');
            if (a.ContainsKey("serial")) wap.Serial = a["serial"];
            if (a.ContainsKey("site")) wap.Site = a["site"];
            Console.WriteLine("WAP stand-in on 127.0.0.1:" + wap.Port);
            string line;
            while ((line = Console.ReadLine()) != null)
                if (line.Trim() != "") wap.Send(line.Trim());
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
