// Stand-in for a key cabinet (a device; not rebuilt). Listens on 127.0.0.1:<port>, greets each client with
// a "connected" panel event, answers every command of 031_KeySystemsInterface with a <cmdreply> line
// (uploads of users, groups, key status and events from its own lists; the built-in "admin" user
// and group can't be deleted), keeps users, groups, key timeouts
// and lit keys, and sends event lines (keyevent, doorevent, alarmevent, ...) given on stdin or by Send.
// Usage: mono KeyCabinet.exe [port=1010] [keys=8]; every received command is printed as "<< line".
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace KeyCabinet
{
    public class Cabinet
    {
        static readonly Regex Element = new Regex(@"<(\w+)([^>]*)>(.*?)</\1>");
        static readonly Regex Attr = new Regex(@"(\w+)=(\S+)");
        readonly TcpListener listener;
        readonly List<NetworkStream> clients = new List<NetworkStream>();
        readonly List<string> events = new List<string>();
        public readonly List<string> Received = new List<string>();
        public readonly Dictionary<string, string> Users = new Dictionary<string, string> { { "admin", "Administrator" } };
        public readonly Dictionary<string, string> Groups = new Dictionary<string, string> { { "admin", "all" } };
        public readonly Dictionary<string, string> KeyTimeouts = new Dictionary<string, string>();
        public readonly List<string> LitKeys = new List<string>();
        public int Keys { get; }
        public string PanelId = "KC1";
        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        public Cabinet(int port, int keys)
        {
            Keys = keys;
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void Stop() { listener.Stop(); lock (clients) foreach (var c in clients) c.Close(); }

        /// <summary>Sends an event line to every client; an eventid is given to *event lines without one.</summary>
        public void Send(string line)
        {
            lock (events)
                if (line.StartsWith("<") && Regex.IsMatch(line, @"^<\w+event\b") && !line.Contains("eventid="))
                {
                    line = line.Insert(line.IndexOf(' ') > 0 && line.IndexOf(' ') < line.IndexOf('>') ? line.IndexOf(' ') : line.IndexOf('>'), " eventid=" + (events.Count + 1));
                    events.Add(line);
                }
            lock (clients) foreach (var c in clients.ToList()) Write(c, line);
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient();
                    var s = client.GetStream();
                    lock (clients) clients.Add(s);
                    Write(s, string.Format("<panelevent eventid={0} panelid={1} assets={2} version=1.0>connected</panelevent>", events.Count + 1, PanelId, Keys));
                    new Thread(() => Read(s)) { IsBackground = true }.Start();
                }
            }
            catch (Exception) { }
        }

        static void Write(NetworkStream s, string line)
        {
            try { var b = Encoding.ASCII.GetBytes(line + "\n"); s.Write(b, 0, b.Length); } catch (Exception) { }
        }

        void Read(NetworkStream s)
        {
            var pending = new StringBuilder();
            var buf = new byte[4096];
            try
            {
                int n;
                while ((n = s.Read(buf, 0, buf.Length)) > 0)
                {
                    pending.Append(Encoding.ASCII.GetString(buf, 0, n));
                    Match m;
                    while ((m = Element.Match(pending.ToString())).Success)
                    {
                        pending.Remove(0, m.Index + m.Length);
                        lock (Received) Received.Add(m.Value);
                        Console.WriteLine("<< " + m.Value);
                        foreach (var reply in Answer(m.Groups[1].Value, Attr.Matches(m.Groups[2].Value).Cast<Match>()
                                     .ToDictionary(a => a.Groups[1].Value, a => a.Groups[2].Value), m.Groups[3].Value))
                            Write(s, reply);
                    }
                }
            }
            catch (Exception) { }
            lock (clients) clients.Remove(s);
        }

        IEnumerable<string> Answer(string tag, Dictionary<string, string> a, string text)
        {
            string v(string k) => a.ContainsKey(k) ? a[k] : "";
            switch (tag)
            {
                case "panel":
                    if (v("type") == "get")
                        return new[] { string.Format("<cmdreply status=ack info={0}>panel</cmdreply>", v("name") == "earliesteventid" ? 1 : events.Count + 1) };
                    break;
                case "upload":
                    if (v("type") == "user")
                        return new[] { "<cmdreply status=ack count=" + Users.Count + ">upload</cmdreply>" }
                            .Concat(Users.Select(u => "<cmdreply status=ack userid=" + u.Key + ">" + u.Value + "</cmdreply>")).ToList();
                    if (v("type") == "group")
                        return new[] { "<cmdreply status=ack count=" + Groups.Count + ">upload</cmdreply>" }
                            .Concat(Groups.Keys.Select(g => "<cmdreply status=ack name=" + g + ">group</cmdreply>")).ToList();
                    if (v("type") == "event")
                    {
                        int start = int.Parse("0" + v("start")), end = int.Parse("0" + v("end"));
                        lock (events)
                            return events.Where((e, i) => i + 1 >= start && i + 1 < end).Concat(new[] { "<cmdreply status=ack>upload</cmdreply>" }).ToList();
                    }
                    break;
                case "keyaudit":
                    return Enumerable.Range(1, Keys).Select(k => string.Format("<cmdreply status=ack pos={0} info={1} lock={1}>key</cmdreply>", k, LitKeys.Contains(k.ToString()) ? "no" : "yes")).ToList();
                case "user":
                    if (v("type") == "delete")
                    {
                        if (v("userid") == "admin" || !Users.Remove(v("userid")))
                            return new[] { "<cmdreply status=nak userid=" + v("userid") + ">user</cmdreply>" };
                    }
                    else
                        Users[v("userid")] = text;
                    return new[] { "<cmdreply status=ack userid=" + v("userid") + ">user</cmdreply>" };
                case "group":
                    if (v("type") != "delete") Groups[text] = v("keylist");
                    else if (text == "admin" || !Groups.Remove(text)) return new[] { "<cmdreply status=nak>group</cmdreply>" };
                    break;
                case "key":
                    foreach (var k in v("keylist").Split(',')) KeyTimeouts[k] = v("timeout");
                    break;
                case "lightkey":
                    LitKeys.Add(v("pos"));
                    return new[] { "<cmdreply status=ack pos=" + v("pos") + ">lightkey</cmdreply>" };
            }
            return new[] { "<cmdreply status=ack>" + tag + "</cmdreply>" };
        }

        public static void Main(string[] args)
        {
            var opt = args.Select(x => x.Split('=')).Where(x => x.Length == 2).ToDictionary(x => x[0], x => x[1]);
            var cab = new Cabinet(opt.ContainsKey("port") ? int.Parse(opt["port"]) : 1010, opt.ContainsKey("keys") ? int.Parse(opt["keys"]) : 8);
            Console.WriteLine("key cabinet on 127.0.0.1:" + cab.Port + "; event lines on stdin");
            string line;
            while ((line = Console.ReadLine()) != null) cab.Send(line.Trim());
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
