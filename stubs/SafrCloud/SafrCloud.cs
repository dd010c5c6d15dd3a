// Stand-in for the face-recognition cloud's people API (a vendor service, not rebuilt), as 010_BrataLix's LibFunctions.vb
// (Safr*) calls it, worked out from those calls: HTTPS on 127.0.0.1 (setting OS\SAFR_Cloud_Server = 127.0.0.1:<port>; the same
// paths serve the local-server form). Every call needs "X-RPC-AUTHORIZATION: <user>:<password>" (else 403); people are kept per
// X-RPC-DIRECTORY.
//   POST /people?insert=true, or ?insert=false&update=true&update-person-id=<id>: the body is the face image (JPEG, PNG or GIF;
//        anything else: 500, no face), X-RPC-EXTERNAL-ID, X-RPC-PERSON-FIRST-NAME-BASE64 / -LAST-NAME-BASE64, X-RPC-ACCESS-CLEARANCE
//        -> 201 {identifiedFaces:[{personId, rootPersonId?, externalId}]}
//   GET  /people/external/<id> -> {people:[...]} (404, empty, when none); GET /rootpeople?start-index=&count= -> a page
//        {personCollectionResponse:{countReturned, startIndex, totalCount}, people:[...]}
//   PUT  /people/<id> (JSON: rootPersonId, accessCardId, accessFacilityId, accessCardFormat, accessOrigin, accessClearance) -> 204
//   DELETE /people/<id> -> 204 (with the people rooted in it), 404 unknown.
// Run: SafrCloud.exe <port> <user>:<password>
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using CloudStandIn;
using Newtonsoft.Json.Linq;

namespace SafrCloud
{
    public class FaceCloud : IDisposable
    {
        readonly HttpsHost _host;
        readonly string _auth;
        int _next = 1;
        /// <summary>Directory -> person id -> person (personId, externalId, firstName, lastName, accessClearance, image size, access fields).</summary>
        public Dictionary<string, SortedDictionary<string, JObject>> Directories = new Dictionary<string, SortedDictionary<string, JObject>>();
        public int Port => _host.Port;

        public FaceCloud(int port, string user, string password)
        {
            _auth = user + ":" + password;
            _host = new HttpsHost(port, Handle);
        }

        static Tuple<int, string> Answer(int status, object body = null) => HttpsHost.Answer(status, body);

        public SortedDictionary<string, JObject> People(string directory = "main")
        {
            lock (Directories)
            {
                if (!Directories.TryGetValue(directory, out var people)) Directories[directory] = people = new SortedDictionary<string, JObject>();
                return people;
            }
        }

        static string Base64Text(string s)
        {
            try { return Encoding.UTF8.GetString(Convert.FromBase64String(s ?? "")); } catch (FormatException) { return ""; }
        }

        Tuple<int, string> Handle(Request req)
        {
            lock (Directories)
            {
                if (req.Header("X-RPC-AUTHORIZATION") != _auth) return Answer(403, new JObject { { "message", "not authorized" } });
                var people = People(req.Header("X-RPC-DIRECTORY") ?? "main");
                string[] p = req.Path.Trim('/').Split('/');
                if (req.Method == "GET" && p[0] == "rootpeople")
                {
                    int start = int.TryParse(req.Query.TryGetValue("start-index", out string si) ? si : "0", out int a) ? a : 0;
                    int count = int.TryParse(req.Query.TryGetValue("count", out string c) ? c : "100", out int b) ? b : 100;
                    var page = people.Values.Skip(start).Take(count).ToList();
                    return Answer(200, new JObject { { "personCollectionResponse", new JObject { { "countReturned", page.Count }, { "startIndex", start }, { "totalCount", people.Count } } },
                        { "people", new JArray(page) } });
                }
                if (p[0] != "people") return Answer(404);
                if (req.Method == "GET" && p.Length == 3 && p[1] == "external")
                {
                    var found = people.Values.Where(x => (string)x["externalId"] == p[2]).ToList();
                    return found.Count == 0 ? Answer(404) : Answer(200, new JObject { { "people", new JArray(found) } });
                }
                if (req.Method == "POST" && p.Length == 1)
                {
                    // No face is looked for: only the first bytes of the body are matched against
                    // the JPEG, PNG and GIF signatures, so any such file longer than four bytes is
                    // accepted.
                    bool image = req.Body.Length > 4 && (req.Body[0] == 0xFF && req.Body[1] == 0xD8 || req.Body[0] == 0x89 && req.Body[1] == 'P'
                        || req.Body[0] == 'G' && req.Body[1] == 'I' && req.Body[2] == 'F');
                    if (!image) return Answer(500, new JObject { { "message", "no face found" } });
                    JObject person;
                    if (req.Query.TryGetValue("update", out string update) && update == "true")
                    {
                        if (!people.TryGetValue(req.Query.TryGetValue("update-person-id", out string uid) ? uid : "", out person)) return Answer(404);
                    }
                    else if (req.Query.TryGetValue("insert", out string insert) && insert == "true")
                        people[$"p-{_next}"] = person = new JObject { { "personId", $"p-{_next++}" } };
                    else return Answer(400);
                    person["externalId"] = req.Header("X-RPC-EXTERNAL-ID");
                    person["firstName"] = Base64Text(req.Header("X-RPC-PERSON-FIRST-NAME-BASE64"));
                    person["lastName"] = Base64Text(req.Header("X-RPC-PERSON-LAST-NAME-BASE64"));
                    person["accessClearance"] = req.Header("X-RPC-ACCESS-CLEARANCE");
                    // Only the image's length is kept, not its bytes.
                    person["imageBytes"] = req.Body.Length;
                    return Answer(201, new JObject { { "identifiedFaces", new JArray(person) } });
                }
                if (p.Length != 2 || !people.TryGetValue(p[1], out JObject one)) return Answer(404);
                if (req.Method == "PUT")
                {
                    if (!(req.Json is JObject changes)) return Answer(400);
                    // Every property in the JSON is copied onto the person as sent, with no check
                    // against the named access fields.
                    foreach (var f in changes.Properties()) one[f.Name] = f.Value;
                    return Answer(204);
                }
                if (req.Method == "DELETE")
                {
                    foreach (var id in people.Where(x => x.Key == p[1] || (string)x.Value["rootPersonId"] == p[1]).Select(x => x.Key).ToList())
                        people.Remove(id);
                    return Answer(204);
                }
                return Answer(405);
            }
        }

        public void Dispose() => _host.Dispose();

        public static void Main(string[] args)
        {
            var cloud = new FaceCloud(int.Parse(args[0]), args[1].Split(':')[0], args[1].Split(':')[1]);
            Console.WriteLine($"Face-recognition cloud stand-in on https://127.0.0.1:{cloud.Port}/people");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
