// Stand-in for a video management server's REST v2 API (a vendor server, not rebuilt), as 035's web video driver
// (Video/HanwhaWisenet.cs) and 010's Wisenet adapter call it: HTTPS (self-signed certificate made at start) and plain
// HTTP on one port of 127.0.0.1.
//   POST /rest/v2/login/sessions {username,password} -> {token, ageS, expiresInS} (401 on other credentials)
//   GET  /rest/v2/login/sessions/current, /rest/v2/servers, /rest/v2/devices -> need "Authorization: Bearer <token>"
//   GET  /api/getNonce (HTTP Basic login) -> {reply:{nonce, realm}}; nonces are kept to check media auth= keys (AuthKeyValid)
//   GET  /api/ptz?cameraId=&command=GetPresetsPtzCommand | RelativeMovePtzCommand&pan=&tilt=&zoom= |
//        ActivatePresetPtzCommand&presetId={id} (bearer) -> {reply:...}; each camera keeps its pan/tilt/zoom position
// Servers and cameras are what the caller adds. Run: VmsRest.exe <port> <user> <password> <server> <camera>[,<camera>...]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

namespace VmsRest
{
    public class VmsServer : IDisposable
    {
        readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        readonly X509Certificate2 _cert = CloudStandIn.SelfSignedCertificate.Make();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        readonly HashSet<string> _tokens = new HashSet<string>();
        readonly string _user, _password;
        public List<Dictionary<string, object>> Servers { get; } = new List<Dictionary<string, object>>();
        public List<Dictionary<string, object>> Devices { get; } = new List<Dictionary<string, object>>();
        public int Port { get; }
        public int Logins { get; private set; }
        public const string Realm = "VMS";
        readonly HashSet<string> _nonces = new HashSet<string>();
        /// <summary>Per camera id (no braces): pan, tilt, zoom.</summary>
        public Dictionary<string, double[]> Positions { get; } = new Dictionary<string, double[]>();
        /// <summary>Per camera id: preset id (no braces) -> name and position.</summary>
        public Dictionary<string, Dictionary<string, Tuple<string, double[]>>> Presets { get; } = new Dictionary<string, Dictionary<string, Tuple<string, double[]>>>();

        public VmsServer(int port, string user, string password)
        {
            _user = user;
            _password = password;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        /// <summary>Adds a media server; ids go out in braces, as the driver trims them.</summary>
        public string AddServer(string name)
        {
            string id = Guid.NewGuid().ToString();
            Servers.Add(new Dictionary<string, object> { { "id", "{" + id + "}" }, { "name", name } });
            return id;
        }

        public string AddCamera(string serverId, string name, string model)
        {
            string id = Guid.NewGuid().ToString();
            Devices.Add(new Dictionary<string, object> { { "id", "{" + id + "}" }, { "deviceType", "Camera" }, { "model", model }, { "name", name },
                { "serverId", "{" + serverId + "}" }, { "parameters", new Dictionary<string, object>() } });
            lock (Positions) { Positions[id] = new double[3]; Presets[id] = new Dictionary<string, Tuple<string, double[]>>(); }
            return id;
        }

        /// <summary>Stores the camera's current position under a new preset.</summary>
        public string AddPreset(string cameraId, string name)
        {
            string id = Guid.NewGuid().ToString();
            lock (Positions) Presets[cameraId][id] = Tuple.Create(name, (double[])Positions[cameraId].Clone());
            return id;
        }

        /// <summary>True for a media auth= key: Base64 of "user:nonce:md5(md5(lower(user):realm:password):nonce:md5("GET:"))" with a nonce given out.</summary>
        public bool AuthKeyValid(string key)
        {
            string[] p = Encoding.UTF8.GetString(Convert.FromBase64String(key)).Split(':');
            if (p.Length != 3 || p[0] != _user) return false;
            lock (_nonces) if (!_nonces.Contains(p[1])) return false;
            string ha1 = Md5($"{_user.ToLower()}:{Realm}:{_password}");
            return p[2] == Md5($"{ha1}:{p[1]}:{Md5("GET:")}");
        }

        static string Md5(string s)
        {
            using (var md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(s)).Select(b => b.ToString("x2")));
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    var client = _listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (Exception) { }
        }

        void Serve(TcpClient client)
        {
            try
            {
                using (client)
                {
                    var first = new byte[1];
                    client.Client.Receive(first, SocketFlags.Peek);
                    Stream ssl = client.GetStream();
                    if (first[0] == 0x16)
                    {
                        var tls = new SslStream(ssl);
                        tls.AuthenticateAsServer(_cert, false, System.Security.Authentication.SslProtocols.Tls12, false);
                        ssl = tls;
                    }
                    var head = new StringBuilder();
                    while (!head.ToString().EndsWith("\r\n\r\n"))
                    {
                        int b = ssl.ReadByte();
                        if (b < 0) return;
                        head.Append((char)b);
                    }
                    var lines = head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    var headers = lines.Skip(1).Select(l => l.Split(new[] { ':' }, 2)).ToDictionary(p => p[0].Trim().ToLower(), p => p[1].Trim());
                    var body = new byte[headers.ContainsKey("content-length") ? int.Parse(headers["content-length"]) : 0];
                    for (int n = 0; n < body.Length;) n += ssl.Read(body, n, body.Length - n);
                    string[] request = lines[0].Split(' ');
                    headers.TryGetValue("authorization", out string auth);
                    int status = Answer(request[0], request[1], auth, Encoding.UTF8.GetString(body), out string answer);
                    byte[] data = Encoding.UTF8.GetBytes(answer);
                    string challenge = status == 401 && request[1] == "/api/getNonce" ? $"WWW-Authenticate: Basic realm=\"{Realm}\"\r\n" : "";
                    byte[] top = Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(status == 200 ? "OK" : status == 404 ? "Not Found" : "Unauthorized")}\r\n{challenge}Content-Type: application/json\r\nContent-Length: {data.Length}\r\nConnection: close\r\n\r\n");
                    ssl.Write(top, 0, top.Length);
                    ssl.Write(data, 0, data.Length);
                    ssl.Flush();
                }
            }
            catch (Exception) { }
        }

        int Answer(string method, string path, string auth, string body, out string answer)
        {
            answer = "{}";
            if (method == "POST" && path == "/rest/v2/login/sessions")
            {
                var login = _json.Deserialize<Dictionary<string, object>>(body);
                if (!(_user.Equals(login["username"]) && _password.Equals(login["password"]))) return 401;
                string token = Guid.NewGuid().ToString("N");
                lock (_tokens) _tokens.Add(token);
                Logins++;
                answer = _json.Serialize(new Dictionary<string, object> { { "token", token }, { "ageS", 0 }, { "expiresInS", 3600 } });
                return 200;
            }
            if (method == "GET" && path == "/api/getNonce")
            {
                if (auth != "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(_user + ":" + _password))) return 401;
                string nonce = Guid.NewGuid().ToString("N");
                lock (_nonces) _nonces.Add(nonce);
                answer = _json.Serialize(new { reply = new { nonce, realm = Realm } });
                return 200;
            }
            bool known;
            lock (_tokens) known = auth != null && auth.StartsWith("Bearer ") && _tokens.Contains(auth.Substring(7));
            if (!known) return 401;
            if (path.StartsWith("/api/ptz?")) return Ptz(path.Substring(9), ref answer);
            switch (path)
            {
                case "/rest/v2/login/sessions/current": return 200;
                case "/rest/v2/servers": answer = _json.Serialize(Servers); return 200;
                case "/rest/v2/devices": answer = _json.Serialize(Devices); return 200;
            }
            return 404;
        }

        int Ptz(string query, ref string answer)
        {
            var q = query.Split('&').Select(p => p.Split(new[] { '=' }, 2)).ToDictionary(p => p[0], p => Uri.UnescapeDataString(p.Length > 1 ? p[1] : ""));
            string camera = q.TryGetValue("cameraId", out string c) ? c.Trim('{', '}') : "";
            q.TryGetValue("command", out string command);
            lock (Positions)
            {
                if (!Positions.TryGetValue(camera, out double[] at)) return 404;
                switch (command)
                {
                    case "GetPresetsPtzCommand":
                        answer = _json.Serialize(new { reply = Presets[camera].Select(p => new { id = "{" + p.Key + "}", name = p.Value.Item1 }) });
                        return 200;
                    case "RelativeMovePtzCommand":
                        string[] axes = { "pan", "tilt", "zoom" };
                        for (int i = 0; i < 3; i++)
                            at[i] += double.Parse(q[axes[i]], System.Globalization.CultureInfo.InvariantCulture);
                        return 200;
                    case "ActivatePresetPtzCommand":
                        if (!Presets[camera].TryGetValue(q["presetId"].Trim('{', '}'), out var preset)) return 404;
                        Array.Copy(preset.Item2, at, 3);
                        return 200;
                }
            }
            return 404;
        }

        public void Dispose() => _listener.Stop();

        public static void Main(string[] args)
        {
            var server = new VmsServer(int.Parse(args[0]), args[1], args[2]);
            string serverId = server.AddServer(args[3]);
            foreach (string camera in args[4].Split(','))
                server.AddCamera(serverId, camera, "VMS-CAM");
            Console.WriteLine($"VMS REST stand-in on https://127.0.0.1:{server.Port}/rest/v2");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
