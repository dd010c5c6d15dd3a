// Stand-in for a Bosch B series intrusion panel (a device, not rebuilt): a TLS listener on 127.0.0.1 that
// answers the Mode2 frames 024_DalteDor's BoschPanel sends (01 LEN CMD data; replies FC ACK, FD NAK, FE data).
// It keeps areas, points, outputs, doors, texts, users and schedules in memory, and every change a command makes
// (and every line "event <code> <slot2> <code1> <code2> <slot5>" read from stdin) is logged as a raw event that the
// client polls with 0x15. As a panel, it keeps its event count across a restart: the count is kept in a file
// (BoschPanelStandIn.count beside the program, or the one named), and events are numbered on from it.
// The certificate is self-signed and made at start.
// Usage: mono BoschPanelStandIn.exe [port=7700] [passcode=Bosch_Auto] [count file]
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace BoschPanelStandIn
{
    public class PanelStandIn
    {
        public const int Areas = 8, Points = 16, Outputs = 8, Users = 20, Keypads = 1, Doors = 1;
        public readonly byte[] AreaStatus = new byte[Areas + 1];
        public readonly byte[] PointStatus = new byte[Points + 1];
        public readonly bool[] OutputOn = new bool[256];
        public readonly SortedSet<ushort> Bypassed = new SortedSet<ushort>();
        public readonly Dictionary<string, string> Texts = new Dictionary<string, string>();
        public readonly Dictionary<ushort, byte[]> UserRecords = new Dictionary<ushort, byte[]>();   // uid, group, pin4, name\0, auths
        public readonly Dictionary<ushort, byte[]> UserInfos = new Dictionary<ushort, byte[]>();     // as 0x5A replies it
        public readonly Dictionary<byte, byte[]> Skeds = new Dictionary<byte, byte[]>();             // as 0x5C replies it
        public readonly List<byte[]> Events = new List<byte[]>();
        public readonly string CountFile;   // null: the count is not kept
        uint _first;                        // the sequence number of Events[0]
        readonly List<TcpClient> _clients = new List<TcpClient>();
        public DateTime Clock = DateTime.Now;
        public readonly List<byte> Received = new List<byte>();   // command bytes received, in order
        public string Passcode;
        public int Port { get; private set; }
        TcpListener _listener;
        X509Certificate2 _cert;

        public PanelStandIn(int port, string passcode, string countFile = null)
        {
            Port = port; Passcode = passcode; CountFile = countFile;
            if (countFile != null && File.Exists(countFile)) _first = uint.Parse(File.ReadAllText(countFile).Trim());
            for (int i = 1; i <= Areas; i++) { AreaStatus[i] = 1; Texts["A" + i] = "Area " + i; }
            for (int i = 1; i <= Points; i++) { PointStatus[i] = 3; Texts["P" + i] = "Point " + i; }
            for (int i = 1; i <= Outputs; i++) Texts["O" + i] = "Output " + i;
            for (int i = 1; i <= Doors; i++) Texts["D" + i] = "Door " + i;
        }

        public void Start()
        {
            _cert = MakeCertificate();
            _listener = new TcpListener(IPAddress.Loopback, Port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        /// <summary>Stops listening and drops the links, as a panel that goes down.</summary>
        public void Stop()
        {
            try { _listener.Stop(); } catch { }
            lock (_clients) foreach (var c in _clients) c.Close();
        }

        static X509Certificate2 MakeCertificate()
        {
            var pfx = Path.Combine(Path.GetTempPath(), "boschpanel-" + Guid.NewGuid().ToString("N"));
            var p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("openssl",
                "req -x509 -newkey rsa:2048 -nodes -subj /CN=127.0.0.1 -days 2 -keyout " + pfx + ".key -out " + pfx + ".crt")
            { UseShellExecute = false, RedirectStandardError = true });
            p.StandardError.ReadToEnd(); p.WaitForExit();
            p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("openssl",
                "pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -passout pass:panel -inkey " + pfx + ".key -in " + pfx + ".crt -out " + pfx + ".pfx")
            { UseShellExecute = false, RedirectStandardError = true });
            p.StandardError.ReadToEnd(); p.WaitForExit();
            var cert = new X509Certificate2(File.ReadAllBytes(pfx + ".pfx"), "panel", X509KeyStorageFlags.Exportable);
            foreach (var ext in new[] { ".key", ".crt", ".pfx" }) File.Delete(pfx + ext);
            return cert;
        }

        void AcceptLoop()
        {
            while (true)
            {
                TcpClient c;
                try { c = _listener.AcceptTcpClient(); } catch { return; }
                lock (_clients) _clients.Add(c);
                new Thread(() => Serve(c)) { IsBackground = true }.Start();
            }
        }

        void Serve(TcpClient client)
        {
            try
            {
                using (client)
                using (var ssl = new SslStream(client.GetStream(), false))
                {
                    ssl.AuthenticateAsServer(_cert, false, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, false);
                    // Mono's SslStream holds a client's BeginWrite while its BeginRead waits for data, so the panel
                    // sends a filler byte (0x00, outside any frame) every 100 ms to let the client's requests through.
                    new Thread(() => { try { while (client.Connected) { lock (ssl) ssl.Write(new byte[] { 0 }); Thread.Sleep(100); } } catch { } }) { IsBackground = true }.Start();
                    var buf = new byte[4096];
                    bool loggedIn = false;
                    int n;
                    while ((n = ssl.Read(buf, 0, buf.Length)) > 0)
                    {
                        // The client sends one request per write and waits for its reply; a few requests give a LEN one
                        // longer than the bytes sent (set point/output text), so a read ends a frame too.
                        for (int i = 0; i + 2 < n;)
                        {
                            if (buf[i] != 0x01) { i++; continue; }
                            int len = Math.Min(buf[i + 1], n - i - 2);
                            var frame = new byte[len + 2];
                            Array.Copy(buf, i, frame, 0, len + 2);
                            i += len + 2;
                            byte[] reply;
                            lock (this) reply = Answer(frame, ref loggedIn);
                            lock (ssl) ssl.Write(reply);
                        }
                    }
                }
            }
            catch (Exception e) { Console.Error.WriteLine("panel: " + e.Message); }
        }

        static byte[] Frame(byte resp, IEnumerable<byte> data)
        {
            var l = new List<byte> { 0x01, 0, resp };
            if (data != null) l.AddRange(data);
            l[1] = (byte)(l.Count - 2);
            return l.ToArray();
        }
        static byte[] Ack() { return Frame(0xFC, null); }
        static byte[] Nak() { return Frame(0xFD, null); }
        static byte[] Data(IEnumerable<byte> d) { return Frame(0xFE, d); }
        static byte[] U16(int v) { return new[] { (byte)(v >> 8), (byte)v }; }
        static ushort ToU16(byte[] d, int i) { return (ushort)((d[i] << 8) | d[i + 1]); }
        static byte[] Text(string s) { var l = new List<byte>(Encoding.ASCII.GetBytes(s)); l.Add(0); return l.ToArray(); }

        /// <summary>Logs a raw event: the slots are those of the 0x15 record (event code, then five u16 fields).</summary>
        public void LogEvent(int code, int slot2, int code1, int code2, int slot5)
        {
            var t = DateTime.Now;
            var r = new List<byte>();
            r.AddRange(U16(code)); r.AddRange(U16(slot2)); r.AddRange(U16(code1)); r.AddRange(U16(code2)); r.AddRange(U16(slot5));
            r.Add((byte)(((t.Year - 2010) << 2) | (t.Month >> 2)));
            r.Add((byte)(((t.Month & 3) << 6) | (t.Day << 1) | (t.Hour >> 4)));
            r.Add((byte)(((t.Hour & 0xF) << 4) | (t.Minute >> 2)));
            r.Add((byte)(((t.Minute & 3) << 6) | t.Second));
            while (r.Count < 0x18) r.Add(0);
            lock (this)
            {
                Events.Add(r.ToArray());
                if (CountFile != null) File.WriteAllText(CountFile, (_first + Events.Count).ToString());
            }
        }

        byte[] Answer(byte[] f, ref bool loggedIn)
        {
            byte cmd = f[2];
            Received.Add(cmd);
            if (cmd == 0x01)   // what are you: B5512, three versions, status byte
                return Data(new byte[] { 0xA4, 3, 2, 0, 1, 1, 0, 0, 0, 2, 0, 0, 0, 0 });
            if (cmd == 0x06)
            {
                loggedIn = f.Length >= 28 && Encoding.ASCII.GetString(f, 4, 24).TrimEnd('\0') == Passcode;
                return Data(new byte[] { (byte)(loggedIn ? 1 : 0) });
            }
            if (!loggedIn) return Nak();
            var d = new List<byte>();
            switch (cmd)
            {
                case 0x1F: // capacities
                    d.Add(0); d.AddRange(U16(Areas)); d.AddRange(U16(Points)); d.AddRange(U16(Outputs)); d.AddRange(U16(Users));
                    d.Add(Keypads); d.Add(Doors);
                    return Data(d);
                case 0x12: // clock
                    var c = Clock;
                    return Data(new[] { (byte)c.Month, (byte)c.Day, (byte)(c.Year - 2000), (byte)c.Hour, (byte)c.Minute });
                case 0x11: case 0x58: // set local / UTC time
                    Clock = new DateTime(2000 + f[5], f[3], f[4], f[6], f[7], 0);
                    return Ack();
                case 0x15: // raw events from a sequence number, at most 10 a reply
                {
                    uint seq = (uint)((f[4] << 24) | (f[5] << 16) | (f[6] << 8) | f[7]);
                    seq = Math.Max(_first, Math.Min(seq, _first + (uint)Events.Count));
                    int count = Math.Min(10, (int)(_first + Events.Count - seq));
                    d.Add((byte)count); d.AddRange(new[] { (byte)(seq >> 24), (byte)(seq >> 16), (byte)(seq >> 8), (byte)seq });
                    for (int i = 0; i < count; i++) d.AddRange(Events[(int)(seq - _first) + i]);
                    return Data(d);
                }
                case 0x26: // area status: area, status
                    for (int i = 3; i + 1 < f.Length; i += 2) { int a = ToU16(f, i); if (a < 1 || a > Areas) continue; d.AddRange(U16(a)); d.Add(AreaStatus[a]); }
                    return Data(d);
                case 0x38: // point status
                    for (int i = 3; i + 1 < f.Length; i += 2) { int p = ToU16(f, i); if (p < 1 || p > Points) continue; d.AddRange(U16(p)); d.Add(PointStatus[p]); }
                    return Data(d);
                case 0x31: // output status bit mask, output 1 = bit 7 of byte 0
                    for (int i = 0; i < (Outputs + 7) / 8; i++)
                    {
                        byte b = 0;
                        for (int j = 0; j < 8; j++) if (i * 8 + j + 1 <= Outputs && OutputOn[i * 8 + j + 1]) b |= (byte)(0x80 >> j);
                        d.Add(b);
                    }
                    return Data(d);
                case 0x2B: // configured doors mask
                    d.Add(0x80); return Data(d);
                case 0x2C: // door status: door, status
                    for (int i = 3; i < f.Length; i++) { d.Add(f[i]); d.Add(1); }
                    return Data(d);
                case 0x39: // bypassed points
                    foreach (var p in Bypassed) d.AddRange(U16(p));
                    return Data(d);
                case 0x29: case 0x3C: case 0x33: case 0x2E: // texts
                {
                    string key = (cmd == 0x29 ? "A" : cmd == 0x3C ? "P" : cmd == 0x33 ? "O" : "D") + (cmd == 0x2E ? f[3] : ToU16(f, 3));
                    return Texts.ContainsKey(key) ? Data(Text(Texts[key])) : Nak();
                }
                case 0x2A: case 0x3D: // set area / point text: id, 0, text\0
                    Texts[(cmd == 0x2A ? "A" : "P") + ToU16(f, 3)] = Encoding.ASCII.GetString(f, 6, f.Length - 6).Split('\0')[0];
                    return Ack();
                case 0x34: // set output text: 0, id, 0, text\0
                    Texts["O" + ToU16(f, 4)] = Encoding.ASCII.GetString(f, 7, f.Length - 7).Split('\0')[0];
                    return Ack();
                case 0x32: // output: byte or u16 number, then on/off
                {
                    int o = f.Length == 5 ? f[3] : ToU16(f, 3);
                    if (o < 1 || o > 255) return Nak();
                    OutputOn[o] = f[f.Length - 1] != 0;
                    LogEvent(OutputOn[o] ? 40 : 41, 0, 0, 0, o - 1);
                    return Ack();
                }
                case 0x27: // arm mode + area bit mask
                {
                    byte mode = f[3];
                    for (int i = 4; i < f.Length; i++)
                        for (int j = 0; j < 8; j++)
                        {
                            int a = (i - 4) * 8 + j + 1;
                            if ((f[i] & (0x80 >> j)) == 0 || a > Areas) continue;
                            AreaStatus[a] = mode;
                            LogEvent(mode == 1 ? 55 : 54, a - 1, 0, 0, 0);
                        }
                    return Ack();
                }
                case 0x3A: case 0x3B: // bypass / unbypass
                {
                    ushort p = ToU16(f, 3);
                    if (p < 1 || p > Points) return Nak();
                    if (cmd == 0x3A) Bypassed.Add(p); else Bypassed.Remove(p);
                    LogEvent(cmd == 0x3A ? 35 : 25, 0, p - 1, 0, 0);
                    return Ack();
                }
                case 0x19: // silence
                    LogEvent(77, ToU16(f, 3) - 1, 0, 0, 0);
                    return Ack();
                case 0x41: // set user: uid, group, pin4, name\0, one authority per area
                {
                    ushort uid = ToU16(f, 3);
                    if (uid > Users) return Nak();
                    var rec = new byte[f.Length - 3];
                    Array.Copy(f, 3, rec, 0, rec.Length);
                    UserRecords[uid] = rec;
                    return Ack();
                }
                case 0x5B: // set user info: uid, lang, supervised, 4 x 0, card (>>16, >>24, low, >>8), facility
                {
                    ushort uid = ToU16(f, 3);
                    if (uid > Users || f.Length < 16) return Nak();
                    UserInfos[uid] = new byte[] { f[3], f[4], f[5], f[6], f[7], f[8], f[9], f[10], f[15], f[11], f[12], f[13], f[14], f[5] };
                    return Ack();
                }
                case 0x42:
                    UserRecords.Remove(ToU16(f, 3)); UserInfos.Remove(ToU16(f, 3));
                    return Ack();
                case 0x40:
                    return UserRecords.ContainsKey(ToU16(f, 3)) ? Data(UserRecords[ToU16(f, 3)]) : Nak();
                case 0x5A:
                    return UserInfos.ContainsKey(ToU16(f, 3)) ? Data(UserInfos[ToU16(f, 3)]) : Nak();
                case 0x5D: // set sked: id, enabled, days, holidays, month, day of month, hour, minute, editable; read back alike
                    Skeds[f[3]] = new[] { f[4], f[5], f[6], f[7], f[8], f[9], f[10], f[11] };
                    return Ack();
                case 0x5C:
                    return Data(Skeds.ContainsKey(f[3]) ? Skeds[f[3]] : new byte[8]);
            }
            return Nak();
        }

        public static void Main(string[] args)
        {
            var panel = new PanelStandIn(args.Length > 0 ? int.Parse(args[0]) : 7700, args.Length > 1 ? args[1] : "Bosch_Auto",
                args.Length > 2 ? args[2] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BoschPanelStandIn.count"));
            panel.Start();
            Console.WriteLine("Bosch panel stand-in on 127.0.0.1:" + panel.Port);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                var p = line.Split(' ');
                if (p[0] == "event" && p.Length == 6)
                    panel.LogEvent(int.Parse(p[1]), int.Parse(p[2]), int.Parse(p[3]), int.Parse(p[4]), int.Parse(p[5]));
            }
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
