// Stand-in for the video services that 010's web player adapters (Video/Arcules.vb, VivotekCloud.vb, VivotekVast.vb) call
// (vendor cloud services and an on-site recorder, not rebuilt): HTTPS (self-signed certificate made at start) and plain HTTP
// on one port of 127.0.0.1, with the accounts the caller adds.
//   Arcules cloud:   POST /v1/login {email,password} -> {jwtToken}; GET /v1/organizations (Bearer jwt) -> the account's organisations
//   Vortex cloud:    POST /v1/auth {username,password} and POST /v1/refresh {refresh_token} -> {access_token, refresh_token, expires_in}
//   VAST recorder:   GET /fcgi-bin/system.login (HTTP Basic login) -> a session id as plain text
// Run: CloudVideo.exe <port> <user> <password> [<organisation>]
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

namespace CloudVideo
{
    /// <summary>
    /// Each accepted connection is served on its own background thread. A peek at the first byte
    /// tells a TLS handshake (0x16) from plain HTTP on the same port; the header block is then read
    /// byte by byte up to the blank line, and the body by Content-Length. Answer runs under the
    /// lock on _tokens, which also guards the password, organisation and refresh-token maps and
    /// Requests, so requests are handled one at a time. Each reply closes the connection, and a 401
    /// to a GET with no Authorization header carries a Basic challenge. Refresh tokens are
    /// single-use: a refresh removes the old one and issues a new pair.
    /// </summary>
    public class CloudVideoServer : IDisposable
    {
        readonly TcpListener _listener;
        readonly X509Certificate2 _cert = CloudStandIn.SelfSignedCertificate.Make();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        readonly Dictionary<string, string> _passwords = new Dictionary<string, string>();
        readonly Dictionary<string, string> _organisations = new Dictionary<string, string>();
        /// <summary>Issued tokens and session ids: token -> user and expiry (UTC).</summary>
        readonly Dictionary<string, Tuple<string, DateTime>> _tokens = new Dictionary<string, Tuple<string, DateTime>>();
        readonly Dictionary<string, string> _refreshTokens = new Dictionary<string, string>();
        public int Port { get; }
        /// <summary>Lifetime in seconds of the Vortex access tokens given out.</summary>
        public int ExpiresIn { get; set; } = 3600;
        /// <summary>Method and path of each request, in order.</summary>
        public List<string> Requests { get; } = new List<string>();

        public CloudVideoServer(int port)
        {
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void AddAccount(string user, string password, string organisation = null)
        {
            lock (_tokens) { _passwords[user] = password; _organisations[user] = organisation; }
        }

        /// <summary>True while the token (jwt, access token or session id) was given out and has not expired.</summary>
        public bool TokenValid(string token)
        {
            lock (_tokens) return token != null && _tokens.TryGetValue(token, out var t) && t.Item2 > DateTime.UtcNow;
        }

        string Issue(string user, int seconds)
        {
            string token = Guid.NewGuid().ToString("N");
            _tokens[token] = Tuple.Create(user, DateTime.UtcNow.AddSeconds(seconds));
            return token;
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
                    Stream s = client.GetStream();
                    if (first[0] == 0x16)
                    {
                        var tls = new SslStream(s);
                        tls.AuthenticateAsServer(_cert, false, System.Security.Authentication.SslProtocols.Tls12, false);
                        s = tls;
                    }
                    var head = new StringBuilder();
                    while (!head.ToString().EndsWith("\r\n\r\n"))
                    {
                        int b = s.ReadByte();
                        if (b < 0) return;
                        head.Append((char)b);
                    }
                    var lines = head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    var headers = lines.Skip(1).Select(l => l.Split(new[] { ':' }, 2)).ToDictionary(p => p[0].Trim().ToLower(), p => p[1].Trim());
                    var body = new byte[headers.ContainsKey("content-length") ? int.Parse(headers["content-length"]) : 0];
                    for (int n = 0; n < body.Length;) n += s.Read(body, n, body.Length - n);
                    string[] request = lines[0].Split(' ');
                    headers.TryGetValue("authorization", out string auth);
                    int status;
                    string answer = "{}", type = "application/json";
                    lock (_tokens)
                    {
                        Requests.Add(request[0] + " " + request[1]);
                        status = Answer(request[0], request[1], auth ?? "", Encoding.UTF8.GetString(body), ref answer, ref type);
                    }
                    byte[] data = Encoding.UTF8.GetBytes(answer);
                    string challenge = status == 401 && auth == null && request[0] == "GET" ? "WWW-Authenticate: Basic realm=\"recorder\"\r\n" : "";
                    byte[] top = Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(status == 200 ? "OK" : status == 404 ? "Not Found" : "Unauthorized")}\r\n{challenge}Content-Type: {type}\r\nContent-Length: {data.Length}\r\nConnection: close\r\n\r\n");
                    s.Write(top, 0, top.Length);
                    s.Write(data, 0, data.Length);
                    s.Flush();
                }
            }
            catch (Exception) { }
        }

        int Answer(string method, string path, string auth, string body, ref string answer, ref string type)
        {
            var json = method == "POST" ? _json.Deserialize<Dictionary<string, object>>(body) : null;
            Func<string, string, bool> known = (u, p) => u != null && _passwords.TryGetValue(u, out string pw) && pw == p;
            switch (method + " " + path)
            {
                case "POST /v1/login":
                    if (!known(json["email"] as string, json["password"] as string)) return 401;
                    answer = _json.Serialize(new { jwtToken = Issue((string)json["email"], 3600) });
                    return 200;
                case "GET /v1/organizations":
                    string bearer = auth.StartsWith("Bearer ") ? auth.Substring(7) : null;
                    if (!TokenValid(bearer)) return 401;
                    answer = _json.Serialize(new[] { new { id = _organisations[_tokens[bearer].Item1] } });
                    return 200;
                case "POST /v1/auth":
                case "POST /v1/refresh":
                    string user;
                    if (path == "/v1/auth")
                    {
                        user = json["username"] as string;
                        if (!known(user, json["password"] as string)) return 401;
                    }
                    else if (!_refreshTokens.TryGetValue(json["refresh_token"] as string ?? "", out user)) return 401;
                    else _refreshTokens.Remove((string)json["refresh_token"]);
                    string refresh = Guid.NewGuid().ToString("N");
                    _refreshTokens[refresh] = user;
                    answer = _json.Serialize(new { access_token = Issue(user, ExpiresIn), refresh_token = refresh, expires_in = ExpiresIn });
                    return 200;
                case "GET /fcgi-bin/system.login":
                    string[] basic = auth.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(new[] { ':' }, 2) : null;
                    if (basic == null || basic.Length < 2 || !known(basic[0], basic[1])) return 401;
                    answer = Issue(basic[0], 3600);
                    type = "text/plain";
                    return 200;
            }
            return 404;
        }

        public void Dispose() => _listener.Stop();

        public static void Main(string[] args)
        {
            var server = new CloudVideoServer(int.Parse(args[0]));
            server.AddAccount(args[1], args[2], args.Length > 3 ? args[3] : null);
            Console.WriteLine($"Cloud video stand-in on https://127.0.0.1:{server.Port}/v1 and /fcgi-bin");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
