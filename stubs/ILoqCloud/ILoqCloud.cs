// Stand-in for the lock cloud's v2 REST API (a vendor service, not rebuilt), as 035's iLoq driver calls it on the
// server URI of its controller row (EC_1_Name), e.g. http://127.0.0.1:<port>:
//   POST /api/v2/CreateSession {CustomerCode, UserName, Password} -> {SessionID} (401 on other credentials)
//   then with a "SessionID" header: GET LockGroups, POST SetLockgroup, GET Locks, GET RealEstates, GET Zones, GET KillSession.
// Locks are what the caller adds. Run: ILoqCloud.exe <port> <customer code> <user> <password> <lock serial>:<location> ...
using System;
using System.Collections.Generic;
using System.IO;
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

        public void AddLock(string serialNumber, string locationCode, string hwVersion = "1.0")
        {
            lock (Locks) Locks.Add(new Dictionary<string, object> { { "SerialNumber", serialNumber }, { "LocationCode", locationCode }, { "HwVersion", hwVersion } });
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
                    ctx.Response.StatusCode = answer == null ? (known || path == "CreateSession" ? 401 : 403) : 200;
                    byte[] data = Encoding.UTF8.GetBytes(answer == null ? "" : _json.Serialize(answer));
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
                server.AddLock(args[i].Split(':')[0], args[i].Split(':')[1]);
            Console.WriteLine($"Lock cloud stand-in on {server.ServerUri}/api/v2/");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
