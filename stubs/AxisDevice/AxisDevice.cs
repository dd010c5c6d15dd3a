// Plain stand-in for an Axis A1001 door controller (a device; not rebuilt). It listens on 127.0.0.1 at the
// port of the controller's row (controllers.baud_rate) and asks for HTTP digest auth (user/password given
// on the command line). It answers the CGI calls (param.cgi list/update, date.cgi, io/port.cgi, restart ...),
// the SOAP 1.2 operations posted to /vapix/services (and /vapix/axrio), matched by operation name in any
// namespace. It starts with one door (on relay1), its access point and its reader/relay assignment; Set*/Add* operations
// keep the objects sent and answer their tokens (GetCredentialStatistics counts the credentials), Get*List/Get* answer
// what is kept, door actions set the door mode that GetDoorState answers, io/port.cgi actions set the port states,
// and the event stream /axis-media/media.amp?...event=on, one metadata XML document per line.
// Each line typed on stdin (or passed to Emit) is sent to the connected event streams.
// POST /vapix/eventlogger (JSON FetchEvents) and SOAP FetchEvents answer from the device's event log: each JSON line typed
// on stdin (or passed to Log) is one logged event ({"UtcTime":..., "KeyValues":[{"Key":..,"Value":..}]}), numbered by rowid.
// With a PKCS#12 file (as the DalleMex driver, which always uses https) every connection is TLS.
// Every request seen is printed as "cgi <path>", "soap <Operation>" or "json <Operation>".
// Usage: mono AxisDevice.exe <port> [user] [password] [cert.pfx]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace AxisDevice
{
    public class AxisDeviceStandIn
    {
        const string Realm = "AXIS_ACCC8E000001";
        static readonly XNamespace Soap = "http://www.w3.org/2003/05/soap-envelope";
        readonly TcpListener _listener;
        readonly string _user, _password;
        readonly List<Stream> _streams = new List<Stream>();
        readonly string _nonce = Guid.NewGuid().ToString("N");
        int _nextId;
        public readonly List<string> Seen = new List<string>();
        public X509Certificate2 Certificate;
        readonly List<Newtonsoft.Json.Linq.JObject> _eventLog = new List<Newtonsoft.Json.Linq.JObject>();
        public readonly Dictionary<string, string> Params = new Dictionary<string, string>
        {
            { "root.Properties.System.SerialNumber", "ACCC8E000001" },
            { "root.Network.eth0.MACAddress", "AC:CC:8E:00:00:01" },
            { "root.Network.eth0.IPAddress", "127.0.0.1" },
            { "root.Properties.Firmware.Version", "1.50.0" },
            { "root.Brand.ProdFullName", "A1001 Network Door Controller (stand-in)" },
            { "root.Time.POSIXTimeZone", "GMT0" },
        };
        /// <summary>The objects sent by Set* operations, by kind (Credential, Schedule, ...) and token.</summary>
        public readonly Dictionary<string, Dictionary<string, XElement>> Stored = new Dictionary<string, Dictionary<string, XElement>>();
        Dictionary<string, XElement> Objects(string kind) { if (!Stored.ContainsKey(kind)) Stored[kind] = new Dictionary<string, XElement>(); return Stored[kind]; }
        /// <summary>The mode of each door as the door actions set it (GetDoorState), and the state of each IO port (io/port.cgi).</summary>
        public readonly Dictionary<string, string> DoorModes = new Dictionary<string, string>();
        public readonly Dictionary<string, bool> Ports = new Dictionary<string, bool>();
        // The mode each ONVIF door action leaves the door in.
        static readonly Dictionary<string, string> DoorActions = new Dictionary<string, string>
        {
            { "AccessDoor", "Accessed" }, { "UnlockDoor", "Unlocked" }, { "LockDoor", "Locked" }, { "BlockDoor", "Blocked" }, { "LockDownDoor", "LockedDown" },
            { "LockDownReleaseDoor", "Locked" }, { "LockOpenDoor", "LockedOpen" }, { "LockOpenReleaseDoor", "Locked" }, { "DoubleLockDoor", "DoubleLocked" },
        };

        public AxisDeviceStandIn(int port, string user, string password)
        {
            _user = user; _password = password;
            _listener = new TcpListener(IPAddress.Loopback, port);
            Objects("Schedule")["standard_always"] = new XElement("Schedule", new XElement("token", "standard_always"), new XElement("Name", "Always"));
            // The device's own configuration: one door, its access point (reader IdPoint1) and the IO assignment.
            Keep("Door", XElement.Parse("<Door token=\"Door1\"><Name>Door 1</Name><Description>relay1</Description></Door>"));
            Keep("AccessPoint", XElement.Parse("<AccessPoint><token>AccessPoint1</token><Name>Door1 In</Name><Description>R1</Description><Entity>Door1</Entity><IdPointDevice><IdPoint>IdPoint1</IdPoint></IdPointDevice></AccessPoint>"));
            Keep("IoAssignment", XElement.Parse("<IoAssignment><IoName>Wiegand1</IoName><IoUser><token>IdPoint1</token><Usage>IdPoint</Usage></IoUser></IoAssignment>"));
            Keep("IoAssignment", XElement.Parse("<IoAssignment><IoName>relay1</IoName><IoUser><token>Door1</token><Usage>DoorLock</Usage></IoUser></IoAssignment>"));
        }

        public event Action<string> RequestSeen;

        public void Start()
        {
            _listener.Start();
            new Thread(() =>
            {
                try { while (true) { var c = _listener.AcceptTcpClient(); new Thread(() => Serve(c)) { IsBackground = true }.Start(); } }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            _listener.Stop();
            lock (_streams) { foreach (var s in _streams) try { s.Close(); } catch (Exception) { } _streams.Clear(); }
        }

        /// <summary>Sends one metadata document (one line) to every open event stream.</summary>
        public void Emit(string xml)
        {
            byte[] data = Encoding.UTF8.GetBytes(xml.Replace("\r", "").Replace("\n", "") + "\n");
            lock (_streams)
                foreach (var s in _streams.ToArray())
                    try { s.Write(data, 0, data.Length); s.Flush(); } catch (Exception) { _streams.Remove(s); }
        }

        /// <summary>A notification in the form the event stream carries (e.g. "tns1:Device/tnsaxis:IO/Port", port 0, state 1).</summary>
        public static string Notification(string topic, string source, string data)
        {
            return "<tt:MetadataStream xmlns:tt=\"http://www.onvif.org/ver10/schema\"><tt:Event><wsnt:NotificationMessage xmlns:wsnt=\"http://docs.oasis-open.org/wsn/b-2\" " +
                "xmlns:tns1=\"http://www.onvif.org/ver10/topics\" xmlns:tnsaxis=\"http://www.axis.com/2009/event/topics\"><wsnt:Topic Dialect=\"http://docs.oasis-open.org/wsn/t-1/TopicExpression/Simple\">" +
                topic + "</wsnt:Topic><wsnt:Message><tt:Message UtcTime=\"" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") + "\" PropertyOperation=\"Changed\"><tt:Source>" + source +
                "</tt:Source><tt:Data>" + data + "</tt:Data></tt:Message></wsnt:Message></wsnt:NotificationMessage></tt:Event></tt:MetadataStream>";
        }

        void Note(string what)
        {
            lock (Seen) Seen.Add(what);
            RequestSeen?.Invoke(what);
        }

        void Serve(TcpClient client)
        {
            Stream stream = client.GetStream();
            bool keep = false;
            try
            {
                if (Certificate != null)
                {
                    var ssl = new SslStream(stream, false);
                    ssl.AuthenticateAsServer(Certificate, false, SslProtocols.Tls12, false);
                    stream = ssl;
                }
                while (true)
                {
                    string head = ReadHead(stream);
                    if (head == null) break;
                    var lines = head.Split(new[] { "\r\n" }, StringSplitOptions.None);
                    var first = lines[0].Split(' ');
                    var headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    foreach (var l in lines.Skip(1)) { int i = l.IndexOf(':'); if (i > 0) headers[l.Substring(0, i).Trim()] = l.Substring(i + 1).Trim(); }
                    if (headers.TryGetValue("Expect", out var ex) && ex.StartsWith("100")) Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                    byte[] body = ReadBody(stream, headers);
                    string method = first[0], target = first[1];
                    if (!Authorized(method, target, headers))
                    {
                        Write(stream, "HTTP/1.1 401 Unauthorized\r\nWWW-Authenticate: Digest realm=\"" + Realm + "\", nonce=\"" + _nonce + "\", algorithm=MD5, qop=\"auth\"\r\nContent-Length: 0\r\n\r\n");
                        continue;
                    }
                    string path = target.Split('?')[0];
                    if (path.StartsWith("/axis-media/"))
                    {
                        Note("stream " + target);
                        Write(stream, "HTTP/1.1 200 OK\r\nContent-Type: text/plain\r\nConnection: close\r\n\r\n");
                        lock (_streams) _streams.Add(stream);
                        keep = true;
                        return;
                    }
                    string type = "text/plain", answer;
                    if (path == "/vapix/eventlogger") { answer = JsonAnswer(Encoding.UTF8.GetString(body)); type = "application/json"; }
                    else if (path.StartsWith("/vapix/")) { answer = SoapAnswer(Encoding.UTF8.GetString(body).TrimStart((char)0xFEFF)); type = "application/soap+xml; charset=utf-8"; }
                    else if (path == "/axis-cgi/time.cgi" && body.Length > 0) { answer = TimeAnswer(Encoding.UTF8.GetString(body)); type = "application/json"; }
                    else { Note("cgi " + target); answer = CgiAnswer(path, target.Contains("?") ? target.Substring(target.IndexOf('?') + 1) : ""); }
                    byte[] data = Encoding.UTF8.GetBytes(answer);
                    Write(stream, "HTTP/1.1 200 OK\r\nContent-Type: " + type + "\r\nContent-Length: " + data.Length + "\r\n\r\n");
                    stream.Write(data, 0, data.Length);
                }
            }
            catch (Exception) { }
            finally { if (!keep) client.Close(); }
        }

        string CgiAnswer(string path, string query)
        {
            var q = query.Split('&').Where(p => p.Length > 0).Select(p => p.Split(new[] { '=' }, 2))
                .ToDictionary(p => Uri.UnescapeDataString(p[0]), p => p.Length > 1 ? Uri.UnescapeDataString(p[1]) : "");
            // Answers the host's local clock through DateTime.Now, and the root.Time zone
            // parameters do not change it. The device gives its own time in its configured zone.
            if (path.EndsWith("/date.cgi") && q.TryGetValue("action", out var a) && a == "get")
                return DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "\n";
            if (path.EndsWith("/param.cgi") && q.TryGetValue("action", out a))
            {
                lock (Params)
                {
                    if (a == "list")
                    {
                        var groups = (q.TryGetValue("group", out var g) ? g : "root").Split(',');
                        return string.Concat(Params.Where(p => groups.Any(x => p.Key.StartsWith(x))).Select(p => p.Key + "=" + p.Value + "\n"));
                    }
                    if (a == "update")
                    {
                        foreach (var p in q.Where(p => p.Key.StartsWith("root."))) Params[p.Key] = p.Value;
                        return "OK\n";
                    }
                }
            }
            lock (Ports)
            {
                // action=<port>:/ activates, <port>:\ deactivates; a pulse ("2:/300\") ends in its last state.
                if (path.EndsWith("/io/port.cgi") && q.TryGetValue("action", out a) && a.Contains(":"))
                    Ports[a.Split(':')[0]] = a.EndsWith("/");
                if (path.EndsWith("/io/port.cgi") && q.TryGetValue("checkactive", out var ports))
                    return string.Concat(ports.Split(',').Select(p => "port" + p + "=" + (Ports.TryGetValue(p, out var on) && on ? "active" : "inactive") + "\n"));
            }
            // Every other CGI call, restart included, answers OK and changes nothing, whereas the
            // device would act on it.
            return "OK\n";
        }

        string SoapAnswer(string request)
        {
            var op = XDocument.Parse(request).Root.Element(Soap + "Body").Elements().First();
            Note("soap " + op.Name.LocalName);
            XNamespace ns = op.Name.Namespace;
            string name = op.Name.LocalName;
            var response = new XElement(ns + (name + "Response"), "");   // written <X></X>: Mono's WCF reads no empty <X/> answer
            // A client that wraps arrays (Mono's WCF: <Token><string>..</string></Token>) sends the tokens wrapped.
            var asked = op.Elements().Where(e => e.Name.LocalName == "Token").SelectMany(t => t.HasElements ? t.Elements() : new[] { t }).Select(t => t.Value).ToList();
            lock (Stored)
            {
                // Set<Kind> keeps each object sent under its token (made when empty) and answers the tokens; Remove<Kind> drops them.
                // A client that wraps arrays (Mono's WCF: <X><X>..</X></X>) reads the tokens wrapped too: <Token><string>..</string></Token>.
                if (name.StartsWith("Set"))
                    foreach (var sent in op.Elements().Where(e => e.HasElements || e.HasAttributes))
                    {
                        bool wrapped = sent.Elements().All(e => e.Name == sent.Name) && !sent.HasAttributes;
                        var tokens = (wrapped ? sent.Elements() : new[] { sent }).Select(item => Keep(name.Substring(3), item)).ToList();
                        if (wrapped) response.Add(new XElement(ns + "Token", tokens.Select(t => new XElement(ns + "string", t))));
                        else response.Add(tokens.Select(t => new XElement(ns + "Token", t)));
                    }
                if (name.StartsWith("Remove"))
                    foreach (var token in asked.Concat(op.Elements().Where(e => e.Name.LocalName == "ConfigurationID" || e.Name.LocalName == "RuleID").Select(e => e.Value)))
                        Objects(name.Substring(6)).Remove(token);
                // Add<Kind> (action configurations and rules) keeps the New<Kind> sent under a new id and answers it.
                var added = System.Text.RegularExpressions.Regex.Match(name, "^AddAction(Configuration|Rule)$");
                if (added.Success)
                {
                    string idName = added.Groups[1].Value == "Rule" ? "RuleID" : "ConfigurationID", id = (++_nextId).ToString();
                    Objects(name.Substring(3))[id] = new XElement(ns + name.Substring(3), new XElement(ns + idName, id), op.Elements().First().Elements());
                    response.Add(new XElement(ns + idName, id));
                }
                // Get<Kind>List / Get<Kind>InfoList answer the objects kept (the device's own schedule standard_always included),
                // GetAction<Kind>s the wrapped list, Get<Kind> the objects of the tokens asked.
                var list = System.Text.RegularExpressions.Regex.Match(name, "^Get(\\w+?)(Info)?List$");
                var actions = System.Text.RegularExpressions.Regex.Match(name, "^GetAction(Configuration|Rule)s$");
                if (list.Success)
                    response.Add(Objects(list.Groups[1].Value).Values.Select(o => Named(ns, o, list.Groups[1].Value + list.Groups[2].Value)));
                else if (actions.Success)
                    response.Add(new XElement(ns + (name.Substring(3)), Objects(name.Substring(3, name.Length - 4)).Values.Select(o => Named(ns, o, o.Name.LocalName))));
                else if (name.StartsWith("Get") && Stored.ContainsKey(name.Substring(3)) && asked.Count > 0)
                {
                    var found = asked.Where(Objects(name.Substring(3)).ContainsKey).Select(t => Named(ns, Objects(name.Substring(3))[t], name.Substring(3)));
                    response.Add(op.Elements().Any(e => e.Name.LocalName == "Token" && e.HasElements) ? new[] { new XElement(ns + name.Substring(3), found) } : found.ToArray());
                }
                if (DoorActions.ContainsKey(name)) foreach (var t in asked) DoorModes[t] = DoorActions[name];
                // DoorPhysicalState is always Closed, whatever door action ran. A controller
                // reports what its door monitor senses.
                if (name == "GetDoorState")
                    response.Add(new XElement(ns + "DoorState", new XElement(ns + "DoorPhysicalState", "Closed"), new XElement(ns + "DoorMode", DoorModes.TryGetValue(asked.FirstOrDefault() ?? "", out var mode) ? mode : "Locked")));
                if (name == "FetchEvents")
                {
                    string Arg(string n) => op.Elements().FirstOrDefault(e => e.Name.LocalName == n)?.Value;
                    var found = FetchEvents(long.Parse(Arg("RowID") ?? "0"), Arg("Start") == null ? DateTime.MinValue : System.Xml.XmlConvert.ToDateTime(Arg("Start"), System.Xml.XmlDateTimeSerializationMode.Utc),
                        int.Parse(Arg("Limit") ?? "100"), out bool more);
                    response.Add(found.Select(e => new XElement(ns + "Event", new XElement(ns + "rowid", (long)e["rowid"]), new XElement(ns + "UtcTime", ((DateTime)e["UtcTime"]).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ")),
                        e["KeyValues"].Select(kv => new XElement(ns + "KeyValues", new XElement(ns + "Key", (string)kv["Key"]), new XElement(ns + "Value", (string)kv["Value"]))))), new XElement(ns + "More", more));
                }
                if (name == "GetCredentialStatistics")
                    response.Add(new XElement(ns + "CredentialStatistics", new XElement(ns + "NumberOfCredentials", Objects("Credential").Count),
                        new XElement(ns + "NumberOfDisabledCredentials", Objects("Credential").Values.Count(c => c.Elements().Any(e => e.Name.LocalName == "Enabled" && e.Value == "false")))));
            }
            return new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "SOAP-ENV", Soap), new XElement(Soap + "Body", response))).ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>The JSON time API (time.cgi): getDateTimeInfo answers the clock and the IANA zone; setDateTime/setTimeZone keep what is sent.</summary>
        string TimeAnswer(string request)
        {
            var req = Newtonsoft.Json.Linq.JObject.Parse(request);
            string method = (string)req["method"];
            Note("json time.cgi " + method);
            var data = new Newtonsoft.Json.Linq.JObject();
            lock (Params)
            {
                if (method == "setTimeZone" && req["params"]?["timeZone"] != null) Params["root.Time.TimeZone"] = (string)req["params"]["timeZone"];
                // setDateTime is answered with empty data and sets no clock, and getDateTimeInfo
                // gives UTC as localDateTime whatever zone was set. The device would set its clock
                // and give local time in that zone.
                if (method == "getDateTimeInfo")
                {
                    data["localDateTime"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss");
                    data["timeZone"] = Params.TryGetValue("root.Time.TimeZone", out var tz) ? tz : "Etc/UTC";
                }
            }
            return new Newtonsoft.Json.Linq.JObject { { "apiVersion", "1.0" }, { "method", method }, { "data", data } }.ToString();
        }

        /// <summary>A kept object under the given name, its elements in the answer's namespace (where they had the sender's or none).</summary>
        static XElement Named(XNamespace ns, XElement o, string name)
        {
            return new XElement(ns + name, o.Attributes(), o.Nodes().Select(n => n is XElement e && (e.Name.Namespace == o.Name.Namespace || e.Name.Namespace == XNamespace.None) ? Named(ns, e, e.Name.LocalName) : n));
        }

        string Keep(string kind, XElement item)
        {
            string token = (string)item.Attribute("token") ?? (string)item.Elements().FirstOrDefault(e => e.Name.LocalName == "token") ?? (string)item.Elements().FirstOrDefault(e => e.Name.LocalName == "IoName");
            if (string.IsNullOrEmpty(token)) token = Guid.NewGuid().ToString("N");
            Objects(kind)[token] = item;
            return token;
        }

        /// <summary>Adds one event to the device's event log (what FetchEvents returns).</summary>
        public void Log(string json)
        {
            var e = Newtonsoft.Json.Linq.JObject.Parse(json);
            lock (_eventLog)
            {
                e["rowid"] = _eventLog.Count + 1;
                if (e["UtcTime"] == null) e["UtcTime"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
                _eventLog.Add(e);
            }
        }

        string JsonAnswer(string request)
        {
            var req = Newtonsoft.Json.Linq.JObject.Parse(request);
            var op = req.Properties().First();
            Note("json " + op.Name);
            var p = (Newtonsoft.Json.Linq.JObject)op.Value;
            var found = FetchEvents((long?)p["RowID"] ?? 0, (DateTime?)p["Start"] ?? DateTime.MinValue, (int?)p["Limit"] ?? 100, out bool more);
            return new Newtonsoft.Json.Linq.JObject { { "Event", new Newtonsoft.Json.Linq.JArray(found) }, { "More", more } }.ToString();
        }

        /// <summary>The logged events after row <paramref name="after"/> from <paramref name="start"/> on, at most <paramref name="limit"/>, and whether more remain.</summary>
        List<Newtonsoft.Json.Linq.JObject> FetchEvents(long after, DateTime start, int limit, out bool more)
        {
            lock (_eventLog)
            {
                var found = _eventLog.Where(e => (long)e["rowid"] > after && ((DateTime)e["UtcTime"]).ToUniversalTime() >= start.ToUniversalTime()).ToList();
                more = found.Count > limit;
                return found.Take(limit).ToList();
            }
        }

        bool Authorized(string method, string target, Dictionary<string, string> headers)
        {
            if (!headers.TryGetValue("Authorization", out var auth) || !auth.StartsWith("Digest ", StringComparison.OrdinalIgnoreCase)) return false;
            var f = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var part in SplitFields(auth.Substring(7))) { int i = part.IndexOf('='); if (i > 0) f[part.Substring(0, i).Trim()] = part.Substring(i + 1).Trim().Trim('"'); }
            if (!f.ContainsKey("username") || f["username"] != _user || !f.ContainsKey("response")) return false;
            // The expected hash is built from the nonce, nc and cnonce that the client sends. The
            // nonce is never compared with _nonce and nc is not tracked, so any nonce passes,
            // whereas a digest server accepts only a nonce it issued.
            string ha1 = Md5(_user + ":" + Realm + ":" + _password), ha2 = Md5(method + ":" + (f.TryGetValue("uri", out var u) ? u : target));
            string expected = f.ContainsKey("qop") ? Md5(ha1 + ":" + f["nonce"] + ":" + f["nc"] + ":" + f["cnonce"] + ":" + f["qop"] + ":" + ha2) : Md5(ha1 + ":" + f["nonce"] + ":" + ha2);
            return expected == f["response"];
        }

        static IEnumerable<string> SplitFields(string s)
        {
            var sb = new StringBuilder(); bool quoted = false;
            foreach (char c in s)
            {
                if (c == '"') quoted = !quoted;
                if (c == ',' && !quoted) { yield return sb.ToString(); sb.Clear(); } else sb.Append(c);
            }
            if (sb.Length > 0) yield return sb.ToString();
        }

        static string Md5(string s)
        {
            using (var md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(s)).Select(b => b.ToString("x2")));
        }

        static string ReadHead(Stream s)
        {
            var sb = new StringBuilder();
            int b;
            while ((b = s.ReadByte()) >= 0)
            {
                sb.Append((char)b);
                if (sb.Length >= 4 && sb[sb.Length - 1] == '\n' && sb[sb.Length - 2] == '\r' && sb[sb.Length - 3] == '\n' && sb[sb.Length - 4] == '\r')
                    return sb.ToString(0, sb.Length - 4);
            }
            return null;
        }

        static byte[] ReadBody(Stream s, Dictionary<string, string> headers)
        {
            var body = new MemoryStream();
            if (headers.TryGetValue("Content-Length", out var len)) Copy(s, body, int.Parse(len));
            else if (headers.TryGetValue("Transfer-Encoding", out var te) && te.Contains("chunked"))
                while (true)
                {
                    int size = Convert.ToInt32(ReadLine(s).Split(';')[0].Trim(), 16);
                    if (size == 0) { ReadLine(s); break; }
                    Copy(s, body, size); ReadLine(s);
                }
            return body.ToArray();
        }

        static string ReadLine(Stream s)
        {
            var sb = new StringBuilder(); int b;
            while ((b = s.ReadByte()) >= 0 && b != '\n') if (b != '\r') sb.Append((char)b);
            return sb.ToString();
        }

        static void Copy(Stream s, Stream to, int count)
        {
            var buf = new byte[8192];
            while (count > 0) { int n = s.Read(buf, 0, Math.Min(buf.Length, count)); if (n <= 0) throw new EndOfStreamException(); to.Write(buf, 0, n); count -= n; }
        }

        static void Write(Stream s, string text) { var d = Encoding.ASCII.GetBytes(text); s.Write(d, 0, d.Length); s.Flush(); }

        static void Main(string[] args)
        {
            var device = new AxisDeviceStandIn(int.Parse(args[0]), args.Length > 1 ? args[1] : "root", args.Length > 2 ? args[2] : "pass");
            if (args.Length > 3) device.Certificate = new X509Certificate2(args[3], "");
            device.RequestSeen += what => Console.WriteLine(what);
            device.Start();
            Console.WriteLine("A1001 stand-in on 127.0.0.1:" + args[0]);
            string line;
            while ((line = Console.ReadLine()) != null)
                if (line.Trim().StartsWith("{")) device.Log(line); else if (line.Trim().Length > 0) device.Emit(line);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
