// Stand-in for a video management server (a vendor server, not rebuilt). Listens on http://127.0.0.1:<port>/ and answers
// what 011's ISVideoInterface.HttpVideoController asks: GET /status, GET /cameras, GET /events?after=<seq> (JSON).
// Run: VideoServer.exe <port> [camera names, comma separated]; each input line "<code> <item> <card> [detail]" becomes an event.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

namespace VideoServer
{
    public class Server
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly List<Dictionary<string, object>> _events = new List<Dictionary<string, object>>();
        private readonly string[] _cameras;
        private readonly JavaScriptSerializer _json = new JavaScriptSerializer();

        /// <summary>Request lines seen ("GET /path"), oldest first.</summary>
        public readonly List<string> Requests = new List<string>();

        public Server(int port, params string[] cameras)
        {
            _cameras = cameras;
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            new Thread(Run) { IsBackground = true }.Start();
        }

        public void AddEvent(string code, int item, string card, string detail = "")
        {
            lock (_events)
                _events.Add(new Dictionary<string, object> { { "seq", _events.Count + 1 }, { "code", code }, { "item", item },
                    { "card", card }, { "detail", detail }, { "time", DateTime.Now.ToString("s") } });
        }

        public void Stop()
        {
            _listener.Close();
        }

        private void Run()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); } catch { return; }
                string path = ctx.Request.Url.AbsolutePath;
                lock (Requests) Requests.Add(ctx.Request.HttpMethod + " " + ctx.Request.Url.PathAndQuery);
                object answer = null;
                if (path == "/status")
                    answer = new Dictionary<string, object> { { "serial", "VS-" + ctx.Request.Url.Port }, { "firmware", "1.0" } };
                else if (path == "/cameras")
                    answer = _cameras.Select((name, i) => new Dictionary<string, object> { { "id", "cam" + (i + 1) }, { "name", name }, { "server", "vs" + ctx.Request.Url.Port } }).ToList();
                else if (path == "/events")
                {
                    long after;
                    long.TryParse(ctx.Request.QueryString["after"], out after);
                    lock (_events) answer = _events.Where(e => (int)e["seq"] > after).ToList();
                }
                ctx.Response.StatusCode = answer == null ? 404 : 200;
                byte[] body = Encoding.UTF8.GetBytes(answer == null ? "not found" : _json.Serialize(answer));
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(body, 0, body.Length);
                ctx.Response.Close();
            }
        }

        public static void Main(string[] args)
        {
            var server = new Server(int.Parse(args[0]), (args.Length > 1 ? args[1] : "Camera 1").Split(','));
            Console.WriteLine("video server stand-in on 127.0.0.1:" + args[0]);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                var f = line.Split(' ');
                if (f.Length >= 3) server.AddEvent(f[0], int.Parse(f[1]), f[2], f.Length > 3 ? f[3] : "");
            }
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
