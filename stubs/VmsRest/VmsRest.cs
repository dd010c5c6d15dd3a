// Stand-in for a video management server's REST v2 API (a vendor server, not rebuilt), as 035's web video driver
// (Video/HanwhaWisenet.cs) calls it: HTTPS on 127.0.0.1:<port> with a self-signed certificate made at start.
//   POST /rest/v2/login/sessions {username,password} -> {token, ageS, expiresInS} (401 on other credentials)
//   GET  /rest/v2/login/sessions/current, /rest/v2/servers, /rest/v2/devices -> need "Authorization: Bearer <token>"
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
        readonly X509Certificate2 _cert = MakeCertificate();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        readonly HashSet<string> _tokens = new HashSet<string>();
        readonly string _user, _password;
        public List<Dictionary<string, object>> Servers { get; } = new List<Dictionary<string, object>>();
        public List<Dictionary<string, object>> Devices { get; } = new List<Dictionary<string, object>>();
        public int Port { get; }
        public int Logins { get; private set; }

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
            return id;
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
                using (var ssl = new SslStream(client.GetStream()))
                {
                    ssl.AuthenticateAsServer(_cert, false, System.Security.Authentication.SslProtocols.Tls12, false);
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
                    byte[] top = Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(status == 200 ? "OK" : "Unauthorized")}\r\nContent-Type: application/json\r\nContent-Length: {data.Length}\r\nConnection: close\r\n\r\n");
                    ssl.Write(top);
                    ssl.Write(data);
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
            bool known;
            lock (_tokens) known = auth != null && auth.StartsWith("Bearer ") && _tokens.Contains(auth.Substring(7));
            if (!known) return 401;
            switch (path)
            {
                case "/rest/v2/login/sessions/current": return 200;
                case "/rest/v2/servers": answer = _json.Serialize(Servers); return 200;
                case "/rest/v2/devices": answer = _json.Serialize(Devices); return 200;
            }
            return 404;
        }

        static X509Certificate2 MakeCertificate()
        {
            var rsa = new RSACryptoServiceProvider(2048);
            var builder = new Mono.Security.X509.X509CertificateBuilder(3)
            {
                SerialNumber = Guid.NewGuid().ToByteArray(),
                IssuerName = "CN=127.0.0.1",
                SubjectName = "CN=127.0.0.1",
                NotBefore = DateTime.UtcNow.AddDays(-1),
                NotAfter = DateTime.UtcNow.AddYears(1),
                SubjectPublicKey = rsa
            };
            var p12 = new Mono.Security.X509.PKCS12 { Password = "vms" };
            p12.AddCertificate(new Mono.Security.X509.X509Certificate(builder.Sign(rsa)));
            p12.AddPkcs8ShroudedKeyBag(rsa);
            return new X509Certificate2(p12.GetBytes(), "vms");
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
