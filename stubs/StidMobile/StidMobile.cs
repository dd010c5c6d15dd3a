// Stand-in for the mobile-credential cloud's REST API (a vendor service, not rebuilt), as 010_BrataLix's LibFunctions.vb
// calls it, worked out from those calls: HTTPS on 127.0.0.1 at two ports (settings OS\STID_Server, STID_Port, STID_OAuth_Port).
//   API port: the account's access token as accessToken (query, JSON body or form field).
//   OAuth port: POST /token (Basic client id:secret, grant_type=client_credentials) -> {access_token, expires_in}; then
//   "Authorization: Bearer <access_token>".
//   Both, under /api/: GET GetSiteListV1, GetReaderConfigurationListV1, GetCardLayoutListV2, GetVirtualCardListV2,
//   GetVirtualCardDetailV2 (vcardId), GetReservedCreditsV2; POST AddVirtualCardV2 -> {VirtualCardId} (uses one credit);
//   POST RevokeVirtualCardV1, SendVirtualCardV1 and DELETE DeleteVirtualCardV1 with {ids, siteId}; multipart POST UploadPhotosV2
//   (each file part kept as a photo under its field name) and ImportVirtualCardV2 (a CSV file: a header line of card field
//   names, then one card a line, ',' or ';' separated).
//   Results per id/row in {responseMessage:[{Id|Email, StatusCode}]}: 1 revoked, 20 sent, 25 deleted, 85 photo kept,
//   39 imported; 404 unknown card, 409 revoked card sent, 400 refused (unknown configuration, layout or photo, no e-mail,
//   no credit, not an image). HTTP 200 when all went through, else the first refusal's code; 401 without valid token.
// Run: StidMobile.exe <api port> <oauth port> <access token> <client id>:<secret> <credits> <site id>:<site name> ...
//   (each site gets reader configuration 1 "Main readers" and card layout 1 "Standard"). Cards carry the fields of 010's
//   VirtualCredential (mdlCOM.vb): VirtualCardId, Status, ConfigurationName, CreationDate, ActivationDate, RevokeDate, PhotoId, ...
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using CloudStandIn;
using Newtonsoft.Json.Linq;

namespace StidMobile
{
    public class Site
    {
        public long Id;
        public string Name;
        public Dictionary<string, string> Configurations = new Dictionary<string, string>();
        /// <summary>Numeric layout id -> name.</summary>
        public Dictionary<string, string> Layouts = new Dictionary<string, string>();
        public Dictionary<string, byte[]> Photos = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
        public SortedDictionary<long, JObject> Cards = new SortedDictionary<long, JObject>();
    }

    public class StidCloud : IDisposable
    {
        static readonly string[] CardFields = { "ConfigurationId", "FirstName", "LastName", "PhoneNumber", "PrivateorStidId", "Email",
            "Field1", "Field2", "Field3", "Field4", "Field5", "PhotoName", "CardLayoutName" };
        readonly HttpsHost _api, _oauth;
        readonly Dictionary<string, DateTime> _bearers = new Dictionary<string, DateTime>();
        long _nextCard = 1000;
        public string AccessToken, ClientId, ClientSecret;
        public int Credits;
        public Dictionary<long, Site> Sites = new Dictionary<long, Site>();
        public int ApiPort => _api.Port;
        public int OAuthPort => _oauth.Port;

        public StidCloud(int apiPort, int oauthPort, string accessToken, string clientId, string clientSecret, int credits)
        {
            AccessToken = accessToken;
            ClientId = clientId;
            ClientSecret = clientSecret;
            Credits = credits;
            _api = new HttpsHost(apiPort, r => Handle(r, false));
            _oauth = new HttpsHost(oauthPort, r => Handle(r, true));
        }

        public Site AddSite(long id, string name)
        {
            lock (Sites) return Sites[id] = new Site { Id = id, Name = name };
        }

        static Tuple<int, string> Answer(int status, object body = null) => HttpsHost.Answer(status, body);

        Tuple<int, string> Handle(Request req, bool oauth)
        {
            lock (Sites)
            {
                if (oauth && req.Method == "POST" && req.Path == "/token") return Token(req);
                JToken json = req.Json;
                var parts = req.Parts();
                string Arg(string name) => req.Query.TryGetValue(name, out string q) ? q
                    : json is JObject o && o.GetValue(name, StringComparison.OrdinalIgnoreCase) is JToken t ? t.ToString()
                    : parts.FirstOrDefault(p => p.Item2 == null && string.Equals(p.Item1, name, StringComparison.OrdinalIgnoreCase)) is Tuple<string, string, byte[]> f ? Encoding.UTF8.GetString(f.Item3)
                    : null;
                if (oauth)
                {
                    string auth = req.Header("Authorization") ?? "";
                    if (!auth.StartsWith("Bearer ") || !_bearers.TryGetValue(auth.Substring(7), out DateTime until) || until < DateTime.Now) return Answer(401);
                }
                else if (Arg("accessToken") != AccessToken) return Answer(401);
                if (!req.Path.StartsWith("/api/")) return Answer(404);
                string op = req.Path.Substring(5).TrimEnd('/');
                if (req.Method == "GET" && op == "GetSiteListV1")
                    return Answer(200, new JArray(Sites.Values.Select(s => new JObject { { "SiteId", s.Id }, { "SiteName", s.Name } })));
                if (req.Method == "GET" && op == "GetReservedCreditsV2") return Answer(200, new JObject { { "credits", Credits } });
                if (!long.TryParse(Arg("siteId"), out long siteId) || !Sites.TryGetValue(siteId, out Site site)) return Answer(404);
                switch (req.Method + " " + op)
                {
                    case "GET GetReaderConfigurationListV1":
                        return Answer(200, new JArray(site.Configurations.Select(c => new JObject { { "ConfigurationId", c.Key }, { "ConfigurationName", c.Value } })));
                    case "GET GetCardLayoutListV2":
                        return Answer(200, new JArray(site.Layouts.Select(c => new JObject { { "CardLayoutId", c.Key }, { "CardLayoutName", c.Value } })));
                    case "GET GetVirtualCardListV2": return Answer(200, new JArray(site.Cards.Values));
                    case "GET GetVirtualCardDetailV2":
                        return long.TryParse(Arg("vcardId"), out long id) && site.Cards.TryGetValue(id, out JObject card) ? Answer(200, card) : Answer(404, new JObject());
                    case "POST AddVirtualCardV2":
                        int refused = AddCard(site, json as JObject ?? new JObject(), out long newId);
                        return refused != 0 ? Answer(refused, new JObject { { "message", "refused" } }) : Answer(200, new JObject { { "VirtualCardId", newId } });
                    case "POST RevokeVirtualCardV1": return PerCard(site, json, 1, c => { c["Status"] = "Revoked"; c["RevokeDate"] = DateTime.Now.ToString("s"); return 0; });
                    case "POST SendVirtualCardV1": return PerCard(site, json, 20, c => { if ((string)c["Status"] == "Revoked") return 409; c["Sent"] = (long)c["Sent"] + 1; c["Status"] = "Sent"; c["ActivationDate"] = DateTime.Now.ToString("s"); return 0; });
                    case "DELETE DeleteVirtualCardV1": return PerCard(site, json, 25, c => { site.Cards.Remove((long)c["VirtualCardId"]); return 0; });
                    case "POST UploadPhotosV2":
                        return Results(parts.Where(p => p.Item2 != null).Select(p =>
                        {
                            bool image = p.Item3.Length > 4 && (p.Item3[0] == 0xFF && p.Item3[1] == 0xD8 || p.Item3[0] == 0x89 && p.Item3[1] == 'P' && p.Item3[2] == 'N' && p.Item3[3] == 'G');
                            if (image) site.Photos[p.Item1] = p.Item3;
                            return new JObject { { "PhotoName", p.Item1 }, { "StatusCode", image ? 85 : 400 } };
                        }).ToList());
                    case "POST ImportVirtualCardV2":
                        var rows = new List<JObject>();
                        foreach (var file in parts.Where(p => p.Item2 != null))
                        {
                            var lines = Encoding.UTF8.GetString(file.Item3).Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                            char sep = lines.Length > 0 && lines[0].Contains(";") ? ';' : ',';
                            string[] names = lines.Length > 0 ? lines[0].Split(sep).Select(n => n.Trim()).ToArray() : new string[0];
                            foreach (string line in lines.Skip(1))
                            {
                                var values = line.Split(sep);
                                var fields = new JObject();
                                for (int i = 0; i < names.Length && i < values.Length; i++) fields[names[i]] = values[i].Trim();
                                int code = AddCard(site, fields, out long _);
                                rows.Add(new JObject { { "Email", fields["Email"] }, { "StatusCode", code == 0 ? 39 : code } });
                            }
                        }
                        return Results(rows);
                }
                return Answer(404);
            }
        }

        Tuple<int, string> Token(Request req)
        {
            string basic = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(ClientId + ":" + ClientSecret));
            var form = Request.ParseForm(req.Text);
            if (req.Header("Authorization") != basic || !form.TryGetValue("grant_type", out string grant) || grant != "client_credentials")
                return Answer(401, new JObject { { "error", "invalid_client" } });
            string token = Guid.NewGuid().ToString("N");
            _bearers[token] = DateTime.Now.AddHours(1);
            return Answer(200, new JObject { { "access_token", token }, { "token_type", "bearer" }, { "expires_in", 3600 } });
        }

        /// <summary>0 when the card was made, else the refusal's status.</summary>
        int AddCard(Site site, JObject fields, out long id)
        {
            id = -1;
            string Field(string name) => (string)fields.GetValue(name, StringComparison.OrdinalIgnoreCase) ?? "";
            string layout = Field("CardLayoutName"), photo = Field("PhotoName");
            if (!site.Configurations.ContainsKey(Field("ConfigurationId")) || Field("Email") == "" || Credits <= 0
                || layout != "" && !site.Layouts.ContainsValue(layout) || photo != "" && !site.Photos.ContainsKey(photo))
                return 400;
            Credits--;
            id = _nextCard++;
            var card = new JObject { { "VirtualCardId", id }, { "Status", "Created" }, { "CreationDate", DateTime.Now.ToString("s") }, { "Sent", 0 } };
            foreach (string f in CardFields) card[f] = Field(f);
            if (Field("PrivateorStidId") == "") card["PrivateorStidId"] = id.ToString("X8");
            card["ConfigurationId"] = long.Parse(Field("ConfigurationId"));
            card["ConfigurationName"] = site.Configurations[Field("ConfigurationId")];
            card["CardLayoutId"] = layout == "" ? 0 : long.Parse(site.Layouts.First(l => l.Value == layout).Key);
            card["PhotoId"] = photo == "" ? 0 : site.Photos.Keys.ToList().FindIndex(k => k.Equals(photo, StringComparison.OrdinalIgnoreCase)) + 1;
            site.Cards[id] = card;
            return 0;
        }

        /// <summary>Runs the change on each card named in the body's ids; a change returns 0 or a refusal's status.</summary>
        Tuple<int, string> PerCard(Site site, JToken json, int done, Func<JObject, int> change)
        {
            var results = new List<JObject>();
            foreach (var t in json?["ids"] ?? new JArray())
            {
                long id = (long)t;
                int code = site.Cards.TryGetValue(id, out JObject card) ? change(card) : 404;
                results.Add(new JObject { { "Id", id }, { "StatusCode", code == 0 ? done : code } });
            }
            return Results(results);
        }

        static Tuple<int, string> Results(List<JObject> results)
        {
            int[] ok = { 1, 20, 25, 39, 85 };
            var refusal = results.Select(r => (int)r["StatusCode"]).FirstOrDefault(c => !ok.Contains(c));
            return Answer(results.Count == 0 ? 400 : refusal == 0 ? 200 : refusal, new JObject { { "responseMessage", new JArray(results) } });
        }

        public void Dispose()
        {
            _api.Dispose();
            _oauth.Dispose();
        }

        public static void Main(string[] args)
        {
            var cloud = new StidCloud(int.Parse(args[0]), int.Parse(args[1]), args[2], args[3].Split(':')[0], args[3].Split(':')[1], int.Parse(args[4]));
            foreach (string s in args.Skip(5))
            {
                var site = cloud.AddSite(long.Parse(s.Split(':')[0]), s.Split(':')[1]);
                site.Configurations["1"] = "Main readers";
                site.Layouts["1"] = "Standard";
            }
            Console.WriteLine($"Mobile credential cloud stand-in on https://127.0.0.1:{cloud.ApiPort}/api and (OAuth) :{cloud.OAuthPort}");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
