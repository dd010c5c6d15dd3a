// Stand-in for the key cabinets' cloud REST API (a vendor service, not rebuilt), as 035's Torus driver calls it:
// http://127.0.0.1:<port>/generic/api/ with GET Cabinets -> [{id, name, itemCount, timeZone}] and GET TestEvents ->
// [{eventCode, eventTime, context{cabinetName, cardNumber}}]; each call needs an Authorization header.
// Cabinets and events are what the caller adds. Run: TorusCloud.exe <port> <cabinet name>:<item count> ..., then input lines
// "<event code> <card number> <cabinet name>" (e.g. ITEM_RETRIEVED 12345 Cabinet 1) add events.
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

namespace TorusCloud
{
    public class CloudServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        public List<Dictionary<string, object>> Cabinets { get; } = new List<Dictionary<string, object>>();
        public List<Dictionary<string, object>> Events { get; } = new List<Dictionary<string, object>>();
        public string Endpoint { get; }

        public CloudServer(int port)
        {
            Endpoint = $"http://127.0.0.1:{port}/generic/api/";
            _listener.Prefixes.Add(Endpoint);
            _listener.Start();
            new Thread(Run) { IsBackground = true }.Start();
        }

        public string AddCabinet(string name, int itemCount, string timeZone = "UTC")
        {
            string id = Guid.NewGuid().ToString().ToUpper();
            lock (Cabinets) Cabinets.Add(new Dictionary<string, object> { { "id", id }, { "name", name }, { "itemCount", itemCount }, { "timeZone", timeZone } });
            return id;
        }

        public void AddEvent(string eventCode, string cabinetName, string cardNumber)
        {
            lock (Events) Events.Add(new Dictionary<string, object> { { "eventCode", eventCode }, { "eventTime", DateTime.UtcNow.ToString("o") },
                { "context", new Dictionary<string, object> { { "cabinetName", cabinetName }, { "cardNumber", cardNumber } } } });
        }

        void Run()
        {
            try
            {
                while (true)
                {
                    var ctx = _listener.GetContext();
                    string body = "[]";
                    if (string.IsNullOrEmpty(ctx.Request.Headers["Authorization"])) ctx.Response.StatusCode = 401;
                    else if (ctx.Request.Url.AbsolutePath.EndsWith("/Cabinets")) lock (Cabinets) body = _json.Serialize(Cabinets);
                    else if (ctx.Request.Url.AbsolutePath.EndsWith("/TestEvents")) lock (Events) body = _json.Serialize(Events);
                    else ctx.Response.StatusCode = 404;
                    byte[] data = Encoding.UTF8.GetBytes(body);
                    ctx.Response.ContentType = "application/json";
                    ctx.Response.OutputStream.Write(data, 0, data.Length);
                    ctx.Response.Close();
                }
            }
            catch (Exception) { }
        }

        public void Dispose() => _listener.Close();

        public static void Main(string[] args)
        {
            var server = new CloudServer(int.Parse(args[0]));
            for (int i = 1; i < args.Length; i++)
                server.AddCabinet(args[i].Split(':')[0], int.Parse(args[i].Split(':')[1]));
            Console.WriteLine($"Key cabinet cloud stand-in on {server.Endpoint}");
            // Each input line "<event code> <card number> <cabinet name>" adds an event.
            for (string line; (line = Console.ReadLine()) != null;)
            {
                var w = line.Trim().Split(new[] { ' ' }, 3);
                if (w.Length == 3) server.AddEvent(w[0], w[2], w[1]); else Console.WriteLine("? <event code> <card number> <cabinet name>");
            }
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
