// Stand-in for the lock cloud's v2 REST API (a vendor service, not rebuilt), as 035's iLoq driver calls it on the
// server URI of its controller row (EC_1_Name), e.g. http://127.0.0.1:<port>:
//   POST /api/v2/CreateSession {CustomerCode, UserName, Password} -> {SessionID} (401 on other credentials)
//   then with a "SessionID" header: GET LockGroups, POST SetLockgroup, GET Locks (SerialNumber, HwVersion numbers), GET RealEstates,
//   GET Zones, GET KillSession, GET Locks/<id>/SecurityAccesses, and Persons, Keys, SecurityAccesses and TimeLimitTitles:
//   GET lists what was posted, POST {Person|Key|SecurityAccess|TimeLimitTitle: {...}} keeps it, PUT replaces it, GET <id>/CanDelete,
//   DELETE <id>, GET/PUT Keys/<id>/SecurityAccesses, POST Keys/<id>/Order and Return, GET TimeLimitTitles/<id>/TimeLimitData.
// Locks are what the caller adds. Run: ILoqCloud.exe <port> <customer code> <user> <password> <lock serial>:<location> ...
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

namespace ILoqCloud
{
    public class CloudServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        readonly HashSet<string> _sessions = new HashSet<string>();
        readonly string _customer, _user, _password;
        readonly string _lockGroup = Guid.NewGuid().ToString(), _realEstate = Guid.NewGuid().ToString(), _zone = Guid.NewGuid().ToString();
        public List<Dictionary<string, object>> Locks { get; } = new List<Dictionary<string, object>>();
        // The collections the driver posts to: the name each is posted under and its id field (the name the driver reads).
        static readonly Dictionary<string, (string Wrapper, string Id)> Kinds = new Dictionary<string, (string, string)>
        {
            { "Persons", ("Person", "Person_ID") }, { "Keys", ("Key", "FNKey_ID") },
            { "SecurityAccesses", ("SecurityAccess", "SecurityAccessId") }, { "TimeLimitTitles", ("TimeLimitTitle", "TimeLimitTitleId") }
        };
        public Dictionary<string, List<Dictionary<string, object>>> Stored { get; } = Kinds.Keys.ToDictionary(k => k, k => new List<Dictionary<string, object>>());
        public string SelectedLockGroup { get; private set; }
        public string ServerUri { get; }

        public CloudServer(int port, string customerCode, string user, string password)
        {
            _customer = customerCode;
            _user = user;
            _password = password;
            ServerUri = $"http://127.0.0.1:{port}";
            _listener.Prefixes.Add(ServerUri + "/api/v2/");
            _listener.Start();
            new Thread(Run) { IsBackground = true }.Start();
        }

        public void AddLock(int serialNumber, string locationCode, int hwVersion = 1)
        {
            lock (Locks) Locks.Add(new Dictionary<string, object> { { "FLock_ID", Guid.NewGuid().ToString() }, { "SerialNumber", serialNumber },
                { "LocationCode", locationCode }, { "HwVersion", hwVersion }, { "SecurityAccessIds", new string[0] } });
        }

        /// <summary>The answer to a call on one of the kept collections (null: not known), with its status.</summary>
        object Collection(string method, string[] path, string body, ref int status)
        {
            var (wrapper, idName) = Kinds[path[0]];
            var list = Stored[path[0]];
            var posted = string.IsNullOrEmpty(body) ? null : _json.Deserialize<Dictionary<string, object>>(body);
            var item = path.Length > 1 ? list.FirstOrDefault(o => Convert.ToString(o[idName]) == path[1]) : null;
            string sub = path.Length > 2 ? path[2] : "";
            if (path.Length == 1 && method == "GET") return list.ToArray();
            if (path.Length == 1 && (method == "POST" || method == "PUT"))
            {
                var o = (Dictionary<string, object>)posted[wrapper];
                // A security access comes with SecurityAccess_ID, a key without its id.
                if (!o.ContainsKey(idName) || o[idName] == null) o[idName] = o.TryGetValue("SecurityAccess_ID", out object given) ? given : Guid.NewGuid().ToString();
                foreach (var extra in posted.Where(p => p.Key != wrapper)) o["_" + extra.Key] = extra.Value;
                int at = list.FindIndex(x => Convert.ToString(x[idName]) == Convert.ToString(o[idName]));
                if (method == "PUT" && at < 0) return null;
                if (at >= 0) list[at] = o; else list.Add(o);
                if (path[0] == "TimeLimitTitles") status = 204;
                return new Dictionary<string, object> { { wrapper, o } };
            }
            if (item == null) return null;
            if (method == "DELETE") { list.Remove(item); return true; }
            if (sub == "CanDelete") return item.ContainsKey("_Ordered") ? 2 : 0;
            if (sub == "Order") { item["_Ordered"] = true; return true; }
            if (sub == "Return") { item["State"] = 3; return true; }
            if (sub == "TimeLimitData") return item["_TimeLimitData"];
            if (sub == "SecurityAccesses" && method == "PUT") { item["_SecurityAccessIds"] = posted["SecurityAccessIds"]; status = 204; return true; }
            if (sub == "SecurityAccesses") return Accesses(item["_SecurityAccessIds"]);
            return null;
        }

        /// <summary>The stored security accesses of the given ids, as {SecurityAccesses: [...]}.</summary>
        object Accesses(object ids)
        {
            var wanted = ((System.Collections.IEnumerable)ids ?? new object[0]).Cast<object>().Select(Convert.ToString).ToList();
            return new Dictionary<string, object> { { "SecurityAccesses", Stored["SecurityAccesses"].Where(a => wanted.Contains(Convert.ToString(a["SecurityAccessId"]))).ToArray() } };
        }

        void Run()
        {
            try
            {
                while (true)
                {
                    var ctx = _listener.GetContext();
                    string body = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                    object answer = null;
                    string path = ctx.Request.Url.AbsolutePath.Substring("/api/v2/".Length);
                    bool known;
                    lock (_sessions) known = _sessions.Contains(ctx.Request.Headers["SessionID"] ?? "");
                    if (path == "CreateSession")
                    {
                        var login = _json.Deserialize<Dictionary<string, object>>(body);
                        if (_customer.Equals(login["CustomerCode"]) && _user.Equals(login["UserName"]) && _password.Equals(login["Password"]))
                        {
                            string session = Guid.NewGuid().ToString();
                            lock (_sessions) _sessions.Add(session);
                            answer = new Dictionary<string, object> { { "SessionID", session } };
                        }
                    }
                    else if (known)
                    {
                        switch (path)
                        {
                            case "LockGroups": answer = new[] { new Dictionary<string, object> { { "LockGroup_ID", _lockGroup } } }; break;
                            case "SetLockgroup": SelectedLockGroup = Convert.ToString(_json.Deserialize<Dictionary<string, object>>(body)["LockGroup_ID"]); answer = SelectedLockGroup == _lockGroup; break;
                            case "Locks": lock (Locks) answer = SelectedLockGroup == _lockGroup ? Locks.ToArray() : new Dictionary<string, object>[0]; break;
                            case "RealEstates": answer = new[] { new Dictionary<string, object> { { "RealEstate_ID", _realEstate } } }; break;
                            case "Zones": answer = new[] { new Dictionary<string, object> { { "ZoneId", _zone }, { "Name", "All" }, { "Type", 2 } } }; break;
                            case "KillSession": lock (_sessions) _sessions.Remove(ctx.Request.Headers["SessionID"]); answer = true; break;
                        }
                    }
                    int status = 200;
                    string[] parts = path.Split('/');
                    if (known && Kinds.ContainsKey(parts[0]))
                        try { lock (Stored) answer = Collection(ctx.Request.HttpMethod, parts, body, ref status); } catch (Exception) { status = 400; answer = ""; }
                    else if (known && parts.Length == 3 && parts[0] == "Locks" && parts[2] == "SecurityAccesses")
                        lock (Locks) lock (Stored) answer = Locks.Where(l => (string)l["FLock_ID"] == parts[1]).Select(l => Accesses(l["SecurityAccessIds"])).FirstOrDefault();
                    ctx.Response.StatusCode = answer == null ? (known || path == "CreateSession" ? 401 : 403) : status;
                    byte[] data = Encoding.UTF8.GetBytes(answer == null || status == 204 ? "" : _json.Serialize(answer));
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
            var server = new CloudServer(int.Parse(args[0]), args[1], args[2], args[3]);
            for (int i = 4; i < args.Length; i++)
                server.AddLock(int.Parse(args[i].Split(':')[0]), args[i].Split(':')[1]);
            Console.WriteLine($"Lock cloud stand-in on {server.ServerUri}/api/v2/");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
