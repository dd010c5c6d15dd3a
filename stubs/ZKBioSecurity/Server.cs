// Stand-in for the ZKBioSecurity server that 035's ZKBioSecurityController talks to (a door-management server, not
// rebuilt): plain HTTP on 127.0.0.1 answering the /api calls the controller makes with the JSON it parses, keeping
// doors (one per device), persons, access levels, time zones and holidays in memory. Remote open/close and card
// swipes (POST /standin/swipe?doorId=&cardNo=, checked against the persons, levels and time zones it holds) become
// transactions, served by /api/transaction/monitor and /api/transaction/device/{sn}. Every /api call needs the
// access token; a wrong one gets status 500 and no body.
// Start: mono ZKBioSecurity.exe <port> <access token> [doors]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace ZKBioSecurity
{
    public class Server
    {
        const string TimeFormat = "yyyy-MM-dd HH:mm:ss";
        readonly HttpListener listener = new HttpListener();
        readonly string token;
        readonly object sync = new object();
        readonly List<JObject> doors = new List<JObject>();
        readonly List<JObject> devices = new List<JObject>();
        readonly Dictionary<string, JObject> timezones = new Dictionary<string, JObject>();
        readonly Dictionary<string, JObject> holidays = new Dictionary<string, JObject>();
        readonly Dictionary<string, JObject> levels = new Dictionary<string, JObject>();
        readonly Dictionary<string, JObject> persons = new Dictionary<string, JObject>();
        readonly List<JObject> transactions = new List<JObject>();
        readonly Dictionary<string, int> monitorCursors = new Dictionary<string, int>();
        int nextLevelId = 1;

        /// <summary>Requests served by /api/transaction/monitor.</summary>
        public int MonitorCalls { get; private set; }

        public Server(int port, string accessToken, int doorCount)
        {
            token = accessToken;
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            for (int i = 1; i <= doorCount; i++)
            {
                devices.Add(new JObject { ["id"] = $"dev{i}", ["sn"] = $"ZKSN{i:d4}", ["name"] = $"Device {i}", ["type"] = "C3-100" });
                doors.Add(new JObject { ["id"] = $"door{i}", ["name"] = $"Door {i}", ["deviceId"] = $"dev{i}", ["connect"] = "1", ["sensor"] = "1", ["relay"] = "0" });
            }
            timezones["24-Hour Accessible"] = new JObject { ["name"] = "24-Hour Accessible" };
        }

        public static void Main(string[] args)
        {
            var server = new Server(int.Parse(args[0]), args[1], args.Length > 2 ? int.Parse(args[2]) : 2);
            server.Start();
            Console.WriteLine($"ZKBioSecurity stand-in on 127.0.0.1:{args[0]}");
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch { return; }
                    ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
                }
            }) { IsBackground = true }.Start();
        }

        public void Stop() => listener.Close();

        /// <summary>A copy of what the server holds of one kind: doors, timezones, holidays, levels, persons or transactions.</summary>
        public List<JObject> Items(string kind)
        {
            lock (sync)
            {
                switch (kind)
                {
                    case "doors": return doors.Select(d => (JObject)d.DeepClone()).ToList();
                    case "timezones": return timezones.Values.Select(d => (JObject)d.DeepClone()).ToList();
                    case "holidays": return holidays.Values.Select(d => (JObject)d.DeepClone()).ToList();
                    case "levels": return levels.Values.Select(d => (JObject)d.DeepClone()).ToList();
                    case "persons": return persons.Values.Select(d => (JObject)d.DeepClone()).ToList();
                    default: return transactions.Select(d => (JObject)d.DeepClone()).ToList();
                }
            }
        }

        void Handle(HttpListenerContext ctx)
        {
            int status = 200;
            string body = "";
            try
            {
                var q = ctx.Request.QueryString;
                // A parameter given twice (the controller appends its paging arguments twice) counts once.
                string Arg(string name) => q.GetValues(name)?[0];
                string path = ctx.Request.Url.AbsolutePath;
                string posted = new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd();
                JObject json = posted.TrimStart().StartsWith("{") ? JObject.Parse(posted) : new JObject();
                if (path.StartsWith("/api/") && Arg("access_token") != token)
                    status = 500;
                else
                    lock (sync)
                        body = Route(ctx.Request.HttpMethod, path, Arg, json)?.ToString(Newtonsoft.Json.Formatting.None);
                if (body == null) { status = 404; body = ""; }
            }
            catch (Exception e)
            {
                status = 500;
                body = new JObject { ["code"] = -1, ["message"] = e.Message }.ToString();
            }
            try
            {
                var bytes = Encoding.UTF8.GetBytes(body);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "application/json";
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
            catch (Exception)
            {
                // The listener already answered (e.g. 411 for a POST without a length) or the client left.
            }
        }

        static JObject Ok(JToken data = null) => new JObject { ["code"] = 0, ["message"] = "success", ["data"] = data };

        static JObject Page(IEnumerable<JObject> items, Func<string, string> arg)
        {
            int pageNo = int.Parse(arg("pageNo") ?? "1"), pageSize = int.Parse(arg("pageSize") ?? "100");
            return Ok(new JArray(items.Skip((pageNo - 1) * pageSize).Take(pageSize)));
        }

        JObject Route(string method, string path, Func<string, string> arg, JObject json)
        {
            var seg = path.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
            string tail = seg.Length > 2 ? string.Join("/", seg.Skip(2)) : "";
            string area = seg.Length > 1 ? seg[1] : "";
            switch (area)
            {
                case "person":
                    if (tail == "getLargestPin")
                        return Ok(persons.Keys.Select(p => long.TryParse(p, out long n) ? n : 0).DefaultIfEmpty(0).Max().ToString());
                    if (tail == "add") { persons[(string)json["pin"]] = json; return Ok(); }
                    if (tail.StartsWith("get/")) return persons.TryGetValue(seg[3], out var person) ? Ok(person) : Ok();
                    if (tail.StartsWith("delete/")) { persons.Remove(seg[3]); return Ok(); }
                    break;
                case "door":
                    if (tail == "list") return Page(doors.Select(d => new JObject { ["id"] = d["id"], ["name"] = d["name"], ["deviceId"] = d["deviceId"] }), arg);
                    if (tail == "allDoorState") return Ok(new JArray(doors.Select(State)));
                    var door = doors.FirstOrDefault(d => (string)d["id"] == (arg("doorId") ?? arg("id")));
                    if (tail == "get") return door == null ? Ok() : door;
                    if (tail == "doorStateById") return door == null ? Ok() : State(door);
                    if (tail == "remoteOpenById" || tail == "remoteCloseById")
                    {
                        if (door == null) return new JObject { ["code"] = -1, ["message"] = "no such door" };
                        bool open = tail == "remoteOpenById";
                        door["relay"] = open ? "1" : "0";
                        AddTransaction(door, open ? 8 : 9, "Other", "", "");
                        return Ok();
                    }
                    break;
                case "device":
                    if (tail == "accList") return Page(devices, arg);
                    break;
                case "PersArea":
                    if (tail == "area/list") return Page(new[] { new JObject { ["code"] = "1", ["name"] = "Area Name", ["parentCode"] = null } }, arg);
                    break;
                case "accLevel":
                    if (tail == "list") return Page(levels.Values, arg);
                    if (tail == "add")
                    {
                        var name = (string)json["name"];
                        levels[name] = new JObject { ["id"] = (nextLevelId++).ToString(), ["name"] = name, ["authAreaName"] = json["authAreaName"], ["timeSegName"] = json["timeSegName"], ["doorIds"] = json["doorIds"] };
                        return Ok();
                    }
                    if (tail == "edit")
                    {
                        if (!levels.TryGetValue((string)json["accessLevelName"], out var level)) return new JObject { ["code"] = -1, ["message"] = "no such level" };
                        level["doorIds"] = json["doorIds"];
                        level["timeSegName"] = json["timezoneName"];
                        return Ok();
                    }
                    if (tail == "delete") { foreach (var n in (arg("names") ?? "").Split(',')) levels.Remove(n); return Ok(); }
                    break;
                case "timezone":
                    if (tail == "list") return Page(timezones.Values, arg);
                    if (tail == "add") { timezones[(string)json["name"]] = json; return Ok(); }
                    if (tail.StartsWith("edit/")) { timezones[seg[3]] = json; return Ok(); }
                    if (method == "POST" && seg.Length == 3 && seg[2] != "24-Hour Accessible") { timezones.Remove(seg[2]); return Ok(); }
                    break;
                case "holiday":
                    if (tail == "list") return Page(holidays.Values, arg);
                    if (tail == "add") { holidays[(string)json["name"]] = json; return Ok(); }
                    if (tail.StartsWith("delete/")) { holidays.Remove(seg[3]); return Ok(); }
                    break;
                case "transaction":
                    if (tail == "monitor")
                    {
                        MonitorCalls++;
                        string key = arg("timestamp") ?? "";
                        // A monitor sees the transactions made since its previous call; the first call starts now.
                        int from = monitorCursors.TryGetValue(key, out int cursor) ? cursor : transactions.Count;
                        monitorCursors[key] = transactions.Count;
                        return Ok(new JArray(transactions.Skip(from)));
                    }
                    if (seg.Length == 4 && seg[2] == "device")
                    {
                        DateTime start = DateTime.Parse(arg("startDate")), end = DateTime.Parse(arg("endDate"));
                        return Page(transactions.Where(t => (string)t["devSn"] == seg[3] && InRange(t, start, end)).Reverse(), arg);
                    }
                    break;
                case "swipe":
                    return Swipe(arg("doorId"), arg("cardNo"));
            }
            return null;
        }

        static bool InRange(JObject t, DateTime start, DateTime end)
        {
            var time = DateTime.Parse((string)t["eventTime"]);
            return time >= start && time <= end;
        }

        static JObject State(JObject door) => new JObject { ["id"] = door["id"], ["connect"] = door["connect"], ["sensor"] = door["sensor"], ["relay"] = door["relay"] };

        void AddTransaction(JObject door, int eventNumber, string verifyMode, string pin, string cardNo)
        {
            var device = devices.First(d => (string)d["id"] == (string)door["deviceId"]);
            transactions.Add(new JObject
            {
                ["id"] = (transactions.Count + 1).ToString(),
                ["devSn"] = device["sn"],
                ["eventPointName"] = door["name"],
                ["eventNumber"] = eventNumber,
                ["eventTime"] = DateTime.Now.ToString(TimeFormat),
                ["verifyModeName"] = verifyMode,
                ["pin"] = pin,
                ["cardNo"] = cardNo
            });
        }

        /// <summary>
        /// A card shown at a door: granted (0) when an enabled person holds the card and one of the person's levels
        /// holds the door in a time zone that is open now; 22 when the door is in a level but not now, 23 when not in
        /// the person's levels, 27 when no person holds the card.
        /// </summary>
        JObject Swipe(string doorId, string cardNo)
        {
            lock (sync)
            {
                var door = doors.FirstOrDefault(d => (string)d["id"] == doorId);
                if (door == null) return new JObject { ["code"] = -1, ["message"] = "no such door" };
                var person = persons.Values.FirstOrDefault(p => (string)p["cardNo"] == cardNo || ((string)p["supplyCards"] ?? "").Split(',').Contains(cardNo));
                int result = 27;
                if (person != null)
                {
                    var ids = ((string)person["accLevelIds"] ?? "").Split(',');
                    var doorLevels = levels.Values.Where(l => ids.Contains((string)l["id"]) && ((string)l["doorIds"] ?? "").Split(',').Contains(doorId)).ToList();
                    result = (bool?)person["isDisabled"] == true || doorLevels.Count == 0 ? 23 : doorLevels.Any(l => OpenNow((string)l["timeSegName"])) ? 0 : 22;
                }
                AddTransaction(door, result, "Card", (string)person?["pin"] ?? "", cardNo);
                return Ok(result);
            }
        }

        bool OpenNow(string timezoneName)
        {
            if (timezoneName == "24-Hour Accessible") return true;
            if (timezoneName == null || !timezones.TryGetValue(timezoneName, out var tz)) return false;
            string day = DateTime.Now.DayOfWeek.ToString().ToLowerInvariant();
            string now = DateTime.Now.ToString("HH:mm");
            for (int i = 1; i <= 3; i++)
            {
                var interval = tz[$"interval{i}"];
                string start = (string)interval?[day + "Start"], end = (string)interval?[day + "End"];
                if (start != null && end != null && start != end && string.CompareOrdinal(now, start) >= 0 && string.CompareOrdinal(now, end) <= 0)
                    return true;
            }
            return false;
        }
    }
}
