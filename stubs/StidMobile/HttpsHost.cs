// Shared part of the cloud-service stand-ins stubs/StidMobile, stubs/DoorDeck and stubs/SafrCloud (no vendor code): an
// HTTP/1.1 server on 127.0.0.1 that answers HTTPS (self-signed certificate made at start; the callers don't check it) and
// plain HTTP on one port, one request per connection, and hands each request to the service's handler.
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
using Newtonsoft.Json.Linq;

namespace CloudStandIn
{
    public class Request
    {
        static readonly Encoding Latin1 = Encoding.GetEncoding("ISO-8859-1");
        public string Method, Path;
        public Dictionary<string, string> Query = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body = new byte[0];
        public string Text => Encoding.UTF8.GetString(Body);

        /// <summary>The body as JSON, or null.</summary>
        public JToken Json
        {
            get { try { return JToken.Parse(Text); } catch (Exception) { return null; } }
        }

        public string Header(string name) => Headers.TryGetValue(name, out string v) ? v : null;

        public static Dictionary<string, string> ParseForm(string s) =>
            s.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split(new[] { '=' }, 2))
             .GroupBy(p => Uri.UnescapeDataString(p[0].Replace('+', ' ')), StringComparer.OrdinalIgnoreCase)
             .ToDictionary(g => g.Key, g => Uri.UnescapeDataString((g.First().Length > 1 ? g.First()[1] : "").Replace('+', ' ')), StringComparer.OrdinalIgnoreCase);

        /// <summary>The parts of a multipart/form-data body: field name, file name (null for a plain field) and data.</summary>
        public List<Tuple<string, string, byte[]>> Parts()
        {
            var parts = new List<Tuple<string, string, byte[]>>();
            string type = Header("Content-Type") ?? "";
            int b = type.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase);
            if (b < 0) return parts;
            string boundary = "--" + type.Substring(b + 9).Trim('"');
            foreach (string part in Latin1.GetString(Body).Split(new[] { boundary }, StringSplitOptions.None).Skip(1))
            {
                int end = part.IndexOf("\r\n\r\n");
                if (end < 0) continue;
                string head = part.Substring(0, end), data = part.Substring(end + 4);
                if (data.EndsWith("\r\n")) data = data.Substring(0, data.Length - 2);
                string Attr(string name)
                {
                    int i = head.IndexOf(name + "=\"");
                    return i < 0 ? null : head.Substring(i + name.Length + 2, head.IndexOf('"', i + name.Length + 2) - i - name.Length - 2);
                }
                parts.Add(Tuple.Create(Attr("name"), Attr("filename"), Latin1.GetBytes(data)));
            }
            return parts;
        }
    }

    public sealed class HttpsHost : IDisposable
    {
        readonly TcpListener _listener;
        readonly X509Certificate2 _cert = CloudStandIn.SelfSignedCertificate.Make();
        readonly Func<Request, Tuple<int, string>> _handler;
        public int Port { get; }

        public HttpsHost(int port, Func<Request, Tuple<int, string>> handler)
        {
            _handler = handler;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public static Tuple<int, string> Answer(int status, object body = null) =>
            Tuple.Create(status, body == null ? "" : body is JToken j ? j.ToString(Newtonsoft.Json.Formatting.None) : body.ToString());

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
                        int c = s.ReadByte();
                        if (c < 0) return;
                        head.Append((char)c);
                    }
                    var lines = head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    string[] first3 = lines[0].Split(' ');
                    var req = new Request { Method = first3[0] };
                    string target = Uri.UnescapeDataString(first3[1].Split('?')[0]);
                    req.Path = target;
                    if (first3[1].Contains("?")) req.Query = Request.ParseForm(first3[1].Substring(first3[1].IndexOf('?') + 1));
                    foreach (var l in lines.Skip(1).Select(l => l.Split(new[] { ':' }, 2)).Where(p => p.Length == 2))
                        req.Headers[l[0].Trim()] = l[1].Trim();
                    if (req.Header("Expect") == "100-continue")
                    {
                        var go = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n");
                        s.Write(go, 0, go.Length);
                    }
                    // A request body sent with Transfer-Encoding: chunked and no Content-Length is
                    // read here as empty, while every HTTP/1.1 recipient is required to parse
                    // chunked bodies.
                    req.Body = new byte[int.TryParse(req.Header("Content-Length"), out int length) ? length : 0];
                    for (int n = 0; n < req.Body.Length;)
                    {
                        int r = s.Read(req.Body, n, req.Body.Length - n);
                        if (r <= 0) break;
                        n += r;
                    }
                    Tuple<int, string> answer;
                    lock (_handler) answer = _handler(req);
                    byte[] data = Encoding.UTF8.GetBytes(answer.Item2 ?? "");
                    // The reason phrase here is the HttpStatusCode enum name, so 404 goes out as
                    // NotFound and 204 as NoContent instead of the standard "Not Found" and "No
                    // Content"; a code the enum lacks goes out as its bare number.
                    byte[] top = Encoding.ASCII.GetBytes($"HTTP/1.1 {answer.Item1} {(HttpStatusCode)answer.Item1}\r\nContent-Type: application/json; charset=utf-8\r\n" +
                        $"Content-Length: {data.Length}\r\nConnection: close\r\n\r\n");
                    s.Write(top, 0, top.Length);
                    s.Write(data, 0, data.Length);
                    s.Flush();
                }
            }
            catch (Exception) { }
        }

        public void Dispose() => _listener.Stop();
    }
}
