// Stand-in for the door service router (an outside server; not rebuilt). Listens on http://127.0.0.1:<port>/ for
// SOAP 1.2 + WS-Addressing posts to any service path (/dsr/AccessControl, /dsr/Management). It is generic by
// operation name (the body's first element): entities are kept by kind and <id>:
//   add<X>(x) / modify<X>(x)              store / replace the element <x> (first child) under its <id>
//   remove<X>[Cascading](xId)              delete it (first child holds the id)
//   get<X>Ids()                            <return>id</return> per stored X
//   find<X>s(id*)                          the stored Xs with those ids, each as <return>
//   add<I>[s]To<T>(iId*, tId) / remove<I>[s]From<T>(...)   add / drop <iId> children of the stored T
//   registerCallback(url) / unRegisterCallback     keep / forget the callback address
//   listAllAccessPoints()                  <return><id>..</id></return> per configured access point
//   getAccessPointStatus(accessPointId)    for a configured access point: <return><accessPoint> (online, confirmed, synchronized,
//                                          LOCK_STATE as unlock / lock / pulseOpen(accessPointId, duration ms) last set it)
//   getNewLogs(accessPointId) / getLogsByDate(accessPointId, from, to)   the log entries posted by PostCallback("newEvent")
//                                          for that lock (getNewLogs: those not read yet; getLogsByDate: those in [from, to])
// Any other operation (getStatus, deviceSpecificCommand, ...) is answered with an empty
// <opResponse/>, or by a handler set in Handlers[op]. Every request is kept in Requests (and printed by Main as
// "<< service op"). PostCallback(op, content) posts a DsrCallbackInterface call (newEvent, notifyUpdated) to the
// registered callback address. Unknown ids answer a SOAP fault.
// Usage: mono DoorServiceRouter.exe [port=8080] [accessPointId ...]; a stdin line "newEvent <lockId> <code>" posts an event.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;

namespace DoorServiceRouter
{
    public class Router
    {
        public static readonly XNamespace DSR = "http://xml.assaabloy.com/dsr/2.0";
        static readonly XNamespace SOAP = "http://www.w3.org/2003/05/soap-envelope";
        static readonly XNamespace WSA = "http://www.w3.org/2005/08/addressing";

        public class Request
        {
            public string Service;
            public string Operation;
            public XElement Body;
        }

        readonly HttpListener _listener = new HttpListener();
        readonly object _lock = new object();
        readonly Dictionary<string, Dictionary<string, XElement>> _store = new Dictionary<string, Dictionary<string, XElement>>();

        public ConcurrentQueue<Request> Requests { get; } = new ConcurrentQueue<Request>();
        public ConcurrentDictionary<string, Func<XElement, IEnumerable<XElement>>> Handlers { get; } = new ConcurrentDictionary<string, Func<XElement, IEnumerable<XElement>>>();
        public List<string> AccessPoints { get; } = new List<string>();
        public string CallbackAddress { get; private set; }
        readonly List<XElement> _logs = new List<XElement>();
        readonly HashSet<XElement> _readLogs = new HashSet<XElement>();
        // Until when each lock stays unlocked (unlock: for good, pulseOpen: for its duration, lock: no more).
        readonly Dictionary<string, DateTime> _unlockedUntil = new Dictionary<string, DateTime>();
        public int Port { get; }
        public event Action<Request> Received;

        public Router(int port, params string[] accessPoints)
        {
            Port = port;
            AccessPoints.AddRange(accessPoints);
            _listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
        }

        public void Start()
        {
            _listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            _listener.Close();
        }

        /// <summary>The stored entities of one kind (e.g. "User", "Authorization").</summary>
        public List<XElement> Entities(string kind)
        {
            lock (_lock) { return Kind(kind).Values.ToList(); }
        }

        /// <summary>Waits until a request for the operation has come (or the timeout passes); returns it or null.</summary>
        public Request WaitFor(string operation, int timeoutMs)
        {
            DateTime end = DateTime.Now.AddMilliseconds(timeoutMs);
            do
            {
                Request r = Requests.FirstOrDefault(q => q.Operation == operation);
                if (r != null) return r;
                Thread.Sleep(50);
            } while (DateTime.Now < end);
            return null;
        }

        void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); } catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
            }
        }

        void Serve(HttpListenerContext ctx)
        {
            string text;
            using (StreamReader reader = new StreamReader(ctx.Request.InputStream)) text = reader.ReadToEnd();
            XElement reply;
            int status = 200;
            string op = "unknown";
            string action = DSR.NamespaceName + "/fault";
            try
            {
                XElement envelope = XDocument.Parse(text).Root;
                XElement body = envelope.Element(SOAP + "Body").Elements().First();
                op = body.Name.LocalName;
                Request request = new Request() { Service = ctx.Request.Url.AbsolutePath, Operation = op, Body = body };
                Requests.Enqueue(request);
                Received?.Invoke(request);
                reply = new XElement(DSR + (op + "Response"), Answer(op, body));
                // The reply's action is the request's with Response for Request.
                action = (string)envelope.Descendants(WSA + "Action").FirstOrDefault() ?? DSR.NamespaceName + "/" + op;
                action = (action.EndsWith("Request") ? action.Substring(0, action.Length - 7) : action) + "Response";
            }
            catch (Exception ex)
            {
                status = 500;
                reply = new XElement(SOAP + "Fault", new XElement(SOAP + "Code", new XElement(SOAP + "Value", "soap:Receiver")),
                    new XElement(SOAP + "Reason", new XElement(SOAP + "Text", ex.Message)));
            }
            byte[] bytes = Encoding.UTF8.GetBytes(Envelope(action, reply).ToString(SaveOptions.DisableFormatting));
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "application/soap+xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        static XElement Envelope(string action, XElement content)
        {
            return new XElement(SOAP + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", SOAP.NamespaceName), new XAttribute(XNamespace.Xmlns + "ns2", DSR.NamespaceName),
                new XElement(SOAP + "Header", new XElement(WSA + "Action", action), new XElement(WSA + "MessageID", "urn:uuid:" + Guid.NewGuid().ToString())),
                new XElement(SOAP + "Body", content));
        }

        /// <summary>A lock's LOCK_STATE: UNLOCKED while an unlock or a pulseOpen holds it open, else LOCKED.</summary>
        public string LockState(string accessPointId)
        {
            DateTime until;
            lock (_lock) return _unlockedUntil.TryGetValue(accessPointId, out until) && until > DateTime.Now ? "UNLOCKED" : "LOCKED";
        }

        Dictionary<string, XElement> Kind(string kind)
        {
            Dictionary<string, XElement> d;
            if (!_store.TryGetValue(kind, out d)) _store[kind] = d = new Dictionary<string, XElement>();
            return d;
        }

        static string Lower(string s) { return char.ToLowerInvariant(s[0]) + s.Substring(1); }

        static XElement Returned(object content) { return new XElement("return", content); }

        static XElement Attribute(string name, string value) { return new XElement("accessPointAttributes", new XAttribute("name", name), value); }

        IEnumerable<XElement> Answer(string op, XElement body)
        {
            Func<XElement, IEnumerable<XElement>> handler;
            if (Handlers.TryGetValue(op, out handler)) return handler(body) ?? new XElement[0];
            XElement first = body.Elements().FirstOrDefault();
            Match m;
            lock (_lock)
            {
                if (op == "registerCallback") { CallbackAddress = first.Value; return new XElement[0]; }
                if (op == "unRegisterCallback") { CallbackAddress = null; return new XElement[0]; }
                if (op == "listAllAccessPoints") return AccessPoints.Select(a => Returned(new XElement("id", a)));
                if ((op == "unlock" || op == "lock" || op == "pulseOpen") && AccessPoints.Contains(first?.Value))
                {
                    _unlockedUntil[first.Value] = op == "lock" ? DateTime.MinValue : op == "unlock" ? DateTime.MaxValue : DateTime.Now.AddMilliseconds((double)body.Element("duration"));
                    return new XElement[0];
                }
                if (op == "getAccessPointStatus" && AccessPoints.Contains(first?.Value))
                {
                    return new[] { Returned(new XElement("accessPoint", new XElement("id", first.Value), new XElement("serialNumber", "SN-" + first.Value),
                        new XElement("accessPointType", new XElement("id", "PoE")), new XElement("confirmed", "true"), new XElement("online", "true"),
                        new XElement("syncStatus", "SYNCHRONIZED"), Attribute("DESCRIPTION", "Lock " + first.Value), Attribute("FIRMWARE_VERSION", "1.0.1"),
                        Attribute("BATTERY_LEVEL", "90"), Attribute("LOCK_STATE", LockState(first.Value)), Attribute("DOOR_STATE", "CLOSED"))) };
                }
                if (op == "getNewLogs" || op == "getLogsByDate")
                {
                    string lockId = first?.Value;
                    List<XElement> logs = _logs.Where(l => (string)l.Element("origin")?.Element("originId") == lockId).ToList();
                    if (op == "getNewLogs") logs = logs.Where(_readLogs.Add).ToList();
                    else
                    {
                        DateTime from = (DateTime)body.Element("from"), to = (DateTime)body.Element("to");
                        logs = logs.Where(l => (DateTime)l.Element("timeStamp") >= from && (DateTime)l.Element("timeStamp") <= to).ToList();
                    }
                    return logs.Select(l => Returned(l.Elements())).ToList();
                }
                if ((m = Regex.Match(op, @"^get(\w+)Ids$")).Success) return Kind(m.Groups[1].Value).Keys.Select(k => Returned(k)).ToList();
                if ((m = Regex.Match(op, @"^find(\w+)s$")).Success)
                {
                    Dictionary<string, XElement> d = Kind(m.Groups[1].Value);
                    return body.Elements().Select(e => e.Value).Where(d.ContainsKey).Select(id => Returned(d[id].Elements())).ToList();
                }
                if ((m = Regex.Match(op, @"^(add|remove)(\w+?)s?(To|From)(\w+)$")).Success)
                {
                    string item = Lower(m.Groups[2].Value) + "Id";
                    XElement target = Stored(m.Groups[4].Value, (string)body.Element(Lower(m.Groups[4].Value) + "Id"));
                    foreach (XElement e in body.Elements(item))
                    {
                        target.Elements(item).Where(x => x.Value == e.Value).Remove();
                        if (m.Groups[1].Value == "add") target.Add(new XElement(item, e.Value));
                    }
                    return new XElement[0];
                }
                if ((m = Regex.Match(op, @"^(add|modify)(\w+)$")).Success && first != null && first.Element("id") != null)
                {
                    string kind = m.Groups[2].Value;
                    string id = (string)first.Element("id");
                    if (m.Groups[1].Value == "modify") Stored(kind, id);
                    Kind(kind)[id] = new XElement(first);
                    return new XElement[0];
                }
                if ((m = Regex.Match(op, @"^remove(\w+?)(Cascading)?$")).Success && first != null)
                {
                    Stored(m.Groups[1].Value, first.Value);
                    Kind(m.Groups[1].Value).Remove(first.Value);
                    return new XElement[0];
                }
            }
            return new XElement[0];
        }

        XElement Stored(string kind, string id)
        {
            XElement e;
            if (id == null || !Kind(kind).TryGetValue(id, out e)) throw new InvalidOperationException(kind + " " + id + " does not exist");
            return e;
        }

        /// <summary>Posts a DsrCallbackInterface call (newEvent, notifyUpdated) to the registered callback address; returns the answer.</summary>
        public string PostCallback(string operation, params XElement[] content)
        {
            if (CallbackAddress == null) throw new InvalidOperationException("no callback registered");
            if (operation == "newEvent") lock (_lock) _logs.AddRange(content.Where(c => c.Name == "logEntry"));
            string action = string.Format("{0}/DsrCallbackInterface/{1}", DSR.NamespaceName, operation);
            // Posted from the router's own address (127.0.0.1), which the driver matches to its controller.
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(CallbackAddress.TrimEnd('/') + "/");
            request.ServicePoint.BindIPEndPointDelegate = (sp, remote, retry) => new IPEndPoint(IPAddress.Loopback, 0);
            request.Method = "POST";
            request.ContentType = "application/soap+xml; charset=utf-8";
            byte[] bytes = Encoding.UTF8.GetBytes(Envelope(action, new XElement(DSR + operation, content)).ToString(SaveOptions.DisableFormatting));
            using (Stream s = request.GetRequestStream()) s.Write(bytes, 0, bytes.Length);
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream())) return reader.ReadToEnd();
        }

        /// <summary>A newEvent log entry of one lock.</summary>
        public static XElement LogEntry(string lockId, string code, DateTime time, params XElement[] logData)
        {
            return new XElement("logEntry", new XElement("code", code), new XElement("family", "GENERAL"), new XElement("timeStamp", time.ToString("s")),
                new XElement("origin", new XElement("originId", lockId)), logData);
        }

        public static void Main(string[] args)
        {
            Router router = new Router(args.Length > 0 ? int.Parse(args[0]) : 8080, args.Skip(1).ToArray());
            router.Received += r => Console.WriteLine("<< {0} {1}", r.Service, r.Operation);
            router.Start();
            Console.WriteLine("door service router stand-in on http://127.0.0.1:{0}/", router.Port);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] parts = line.Split(' ');
                try
                {
                    if (parts.Length == 3 && parts[0] == "newEvent") Console.WriteLine(router.PostCallback("newEvent", LogEntry(parts[1], parts[2], DateTime.Now)));
                }
                catch (Exception ex) { Console.WriteLine(ex.Message); }
            }
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
