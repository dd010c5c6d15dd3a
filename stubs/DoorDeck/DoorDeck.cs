// Stand-in for the smart-lock cloud's REST API (a vendor service, not rebuilt), as 010_BrataLix's DoorDeck.vb calls it,
// worked out from those calls: HTTPS on 127.0.0.1 (settings OS\DoorDeck_Server, DoorDeck_Port).
//   POST /auth/token {email, password} -> {authToken (JWT, HS256 with this server's key, sub = user id, exp in 1 h), refreshToken,
//        privateKey (PKCS#8, base64), publicKey (SubjectPublicKeyInfo, base64)}: the user's RSA key pair, made on first need.
//   POST /auth/token/refresh (Bearer refresh token) -> a new token pair.
//   With "Authorization: Bearer <authToken>": GET /site (the caller's sites), /site/{id}/user [{userId, email, displayName, foreign}],
//   /site/{id}/device and /device (the caller's locks) [{id, name}], /device/{id}/users [{userId, email, displayName, foreign, role,
//   publicKey}], /user/{id} {userId, email, publicKey, devices:[{deviceId, role}]}; POST /share/invite/{email} -> {id} (an unknown
//   e-mail becomes a new user); POST /device/{id}/execute with an RS256 JWT signed with the caller's key (iss = caller, sub = lock,
//   nbf/exp around now, operation ADD_USER {user, publicKey, role} or REMOVE_USER {users}); only a lock's ADMIN may -> 204.
//   Refusals: 401 token or signature, 403 not the lock's admin, 404 unknown lock or user, 400 bad operation.
// Run: DoorDeck.exe <port> <admin e-mail>:<password> <site name> <lock id>[,<lock id>...]; an input line
//   "user <e-mail> <display name>" adds a foreign user to the site, "share <lock id> <e-mail>" gives them the lock.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using CloudStandIn;
using Newtonsoft.Json.Linq;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace DoorDeckCloud
{
    /// <summary>
    /// Users, sites and locks are kept in public maps, and every request is handled under the lock
    /// on Users, as are the console commands. Handle turns the path into a route by replacing the
    /// id segment with * (the third segment for share paths, the second otherwise, none for auth);
    /// apart from the two auth routes, each request needs a valid, unexpired HS256 token. PublicKey
    /// makes each user's RSA pair the first time it is needed and reuses it afterwards, so logins,
    /// user listings and execute checks all see the same key. Execute verifies the RS256 signature
    /// with the caller's key, then the issuer, the subject and the nbf/exp window (nbf may be up to
    /// five seconds ahead), and only then checks the admin role. Refresh tokens are removed when
    /// used.
    /// </summary>
    public class User
    {
        public string Id, Email, DisplayName, Password;
        public bool Foreign;
        internal AsymmetricCipherKeyPair Keys;
    }

    public class Lock
    {
        public string Id, Name, SiteId;
        /// <summary>User id -> role (ADMIN or USER).</summary>
        public Dictionary<string, string> Roles = new Dictionary<string, string>();
    }

    public class LockCloud : IDisposable
    {
        readonly HttpsHost _host;
        readonly byte[] _tokenKey = Guid.NewGuid().ToByteArray();
        readonly Dictionary<string, string> _refresh = new Dictionary<string, string>();
        public Dictionary<string, User> Users = new Dictionary<string, User>();
        /// <summary>Site id -> name and member user ids.</summary>
        public Dictionary<string, Tuple<string, HashSet<string>>> Sites = new Dictionary<string, Tuple<string, HashSet<string>>>();
        public Dictionary<string, Lock> Locks = new Dictionary<string, Lock>(StringComparer.OrdinalIgnoreCase);
        public int Port => _host.Port;

        public LockCloud(int port) => _host = new HttpsHost(port, Handle);

        public User AddUser(string email, string displayName, string password = null, bool foreign = false)
        {
            lock (Users)
            {
                var u = new User { Id = Guid.NewGuid().ToString(), Email = email.ToLowerInvariant(), DisplayName = displayName, Password = password, Foreign = foreign };
                return Users[u.Id] = u;
            }
        }

        public User ByEmail(string email)
        {
            lock (Users) return Users.Values.FirstOrDefault(u => u.Email.Equals(email, StringComparison.OrdinalIgnoreCase));
        }

        public string AddSite(string name, params User[] members)
        {
            lock (Users)
            {
                string id = Guid.NewGuid().ToString();
                Sites[id] = Tuple.Create(name, new HashSet<string>(members.Select(m => m.Id)));
                return id;
            }
        }

        public Lock AddLock(string siteId, string id, string name, User admin)
        {
            lock (Users)
            {
                var l = new Lock { Id = id, Name = name, SiteId = siteId };
                l.Roles[admin.Id] = "ADMIN";
                return Locks[id] = l;
            }
        }

        static Tuple<int, string> Answer(int status, object body = null) => HttpsHost.Answer(status, body);

        static string B64Url(byte[] b) => Convert.ToBase64String(b).TrimEnd('=').Replace('+', '-').Replace('/', '_');

        static byte[] UnB64Url(string s)
        {
            s = s.Replace('-', '+').Replace('_', '/');
            return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length % 4) % 4, '='));
        }

        static long Now => DateTimeOffset.UtcNow.ToUnixTimeSeconds();

        string PublicKey(User u)
        {
            if (u.Keys == null)
            {
                var gen = new RsaKeyPairGenerator();
                gen.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
                u.Keys = gen.GenerateKeyPair();
            }
            return Convert.ToBase64String(SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(u.Keys.Public).GetDerEncoded());
        }

        JObject Tokens(User u)
        {
            string head = B64Url(Encoding.UTF8.GetBytes("{\"alg\":\"HS256\",\"typ\":\"JWT\"}"));
            string body = B64Url(Encoding.UTF8.GetBytes(new JObject { { "sub", u.Id }, { "iat", Now }, { "exp", Now + 3600 } }.ToString(Newtonsoft.Json.Formatting.None)));
            string refresh = Guid.NewGuid().ToString("N");
            _refresh[refresh] = u.Id;
            string pub = PublicKey(u);
            return new JObject { { "authToken", $"{head}.{body}.{Sign(head + "." + body)}" }, { "refreshToken", refresh }, { "publicKey", pub },
                { "privateKey", Convert.ToBase64String(PrivateKeyInfoFactory.CreatePrivateKeyInfo(u.Keys.Private).GetDerEncoded()) } };
        }

        string Sign(string data)
        {
            using (var hmac = new HMACSHA256(_tokenKey)) return B64Url(hmac.ComputeHash(Encoding.ASCII.GetBytes(data)));
        }

        /// <summary>The signed-in user of a valid, unexpired token, or null.</summary>
        User Caller(Request req)
        {
            string[] jwt = (req.Header("Authorization") ?? "").Replace("Bearer ", "").Split('.');
            if (jwt.Length != 3 || Sign(jwt[0] + "." + jwt[1]) != jwt[2]) return null;
            var claims = JObject.Parse(Encoding.UTF8.GetString(UnB64Url(jwt[1])));
            return (long)claims["exp"] >= Now && Users.TryGetValue((string)claims["sub"], out User u) ? u : null;
        }

        JObject Member(User u) => new JObject { { "userId", u.Id }, { "email", u.Email }, { "displayName", u.DisplayName }, { "foreign", u.Foreign } };

        Tuple<int, string> Handle(Request req)
        {
            lock (Users)
            {
                string[] p = req.Path.Trim('/').Split('/');
                string route = req.Method + " " + string.Join("/", p.Select((s, i) => i == (p[0] == "share" ? 2 : 1) && p[0] != "auth" ? "*" : s));
                if (route == "POST auth/token")
                {
                    var login = req.Json;
                    var u = ByEmail((string)login?["email"] ?? "");
                    return u != null && u.Password != null && u.Password == (string)login["password"] ? Answer(200, Tokens(u)) : Answer(401, new JObject());
                }
                if (route == "POST auth/token/refresh")
                {
                    string old = (req.Header("Authorization") ?? "").Replace("Bearer ", "");
                    if (!_refresh.TryGetValue(old, out string id)) return Answer(401, new JObject());
                    _refresh.Remove(old);
                    return Answer(200, Tokens(Users[id]));
                }
                User caller = Caller(req);
                if (caller == null) return Answer(401, new JObject());
                Lock lck = p.Length > 1 && p[0] == "device" ? (Locks.TryGetValue(p[1], out Lock l) ? l : null) : null;
                var site = p.Length > 1 && p[0] == "site" && Sites.TryGetValue(p[1], out var s) && s.Item2.Contains(caller.Id) ? s : null;
                switch (route)
                {
                    case "GET site":
                        return Answer(200, new JArray(Sites.Where(x => x.Value.Item2.Contains(caller.Id)).Select(x => new JObject { { "id", x.Key }, { "name", x.Value.Item1 } })));
                    case "GET site/*/user":
                        return site == null ? Answer(404) : Answer(200, new JArray(site.Item2.Select(id => Member(Users[id]))));
                    case "GET site/*/device":
                        return site == null ? Answer(404) : Answer(200, new JArray(Locks.Values.Where(x => x.SiteId == p[1]).Select(x => new JObject { { "id", x.Id }, { "name", x.Name } })));
                    case "GET device":
                        return Answer(200, new JArray(Locks.Values.Where(x => x.Roles.ContainsKey(caller.Id)).Select(x => new JObject { { "id", x.Id }, { "name", x.Name } })));
                    case "GET device/*/users":
                        if (lck == null) return Answer(404);
                        return Answer(200, new JArray(lck.Roles.Select(r =>
                        {
                            var m = Member(Users[r.Key]);
                            m["role"] = r.Value;
                            m["publicKey"] = PublicKey(Users[r.Key]);
                            return m;
                        })));
                    case "GET user/*":
                        if (!Users.TryGetValue(p[1], out User who)) return Answer(404);
                        return Answer(200, new JObject { { "userId", who.Id }, { "email", who.Email }, { "publicKey", PublicKey(who) },
                            { "devices", new JArray(Locks.Values.Where(x => x.Roles.ContainsKey(who.Id)).Select(x => new JObject { { "deviceId", x.Id }, { "role", x.Roles[who.Id] } })) } });
                    case "POST share/invite/*":
                        return Answer(200, new JObject { { "id", (ByEmail(p[2]) ?? AddUser(p[2], p[2])).Id } });
                    case "POST device/*/execute":
                        return lck == null ? Answer(404) : Execute(caller, lck, req.Text.Trim());
                }
                return Answer(404);
            }
        }

        Tuple<int, string> Execute(User caller, Lock lck, string jwt)
        {
            string[] parts = jwt.Split('.');
            if (parts.Length != 3) return Answer(400);
            var signer = SignerUtilities.GetSigner("SHA-256withRSA");
            signer.Init(false, caller.Keys?.Public ?? PublicKeyFactory.CreateKey(Convert.FromBase64String(PublicKey(caller))));
            byte[] signed = Encoding.ASCII.GetBytes(parts[0] + "." + parts[1]);
            signer.BlockUpdate(signed, 0, signed.Length);
            var claims = JObject.Parse(Encoding.UTF8.GetString(UnB64Url(parts[1])));
            if ((string)JObject.Parse(Encoding.UTF8.GetString(UnB64Url(parts[0])))["alg"] != "RS256" || !signer.VerifySignature(UnB64Url(parts[2]))
                || (string)claims["iss"] != caller.Id || !lck.Id.Equals((string)claims["sub"], StringComparison.OrdinalIgnoreCase)
                || (long)claims["nbf"] > Now + 5 || (long)claims["exp"] < Now)
                return Answer(401);
            if (!lck.Roles.TryGetValue(caller.Id, out string role) || role != "ADMIN") return Answer(403);
            var op = claims["operation"];
            switch ((string)op?["type"])
            {
                case "ADD_USER":
                    if (!Users.TryGetValue((string)op["user"] ?? "", out User u)) return Answer(404);
                    if ((string)op["publicKey"] != PublicKey(u)) return Answer(400);
                    lck.Roles[u.Id] = ((string)op["role"] ?? "USER").ToUpperInvariant();
                    return Answer(204);
                case "REMOVE_USER":
                    var ids = (op["users"] ?? new JArray()).Select(t => (string)t).ToList();
                    if (ids.Any(id => !Users.ContainsKey(id))) return Answer(404);
                    ids.ForEach(id => lck.Roles.Remove(id));
                    return Answer(204);
            }
            return Answer(400);
        }

        public void Dispose() => _host.Dispose();

        public static void Main(string[] args)
        {
            var cloud = new LockCloud(int.Parse(args[0]));
            var admin = cloud.AddUser(args[1].Split(':')[0], "Admin", args[1].Split(':')[1]);
            string site = cloud.AddSite(args[2], admin);
            foreach (string id in args[3].Split(','))
                cloud.AddLock(site, id, "Lock " + id, admin);
            Console.WriteLine($"Smart-lock cloud stand-in on https://127.0.0.1:{cloud.Port}/");
            for (string line; (line = Console.ReadLine()) != null;)
            {
                var w = line.Split(new[] { ' ' }, 3);
                lock (cloud.Users)
                {
                    if (w[0] == "user" && w.Length == 3) cloud.Sites[site].Item2.Add(cloud.AddUser(w[1], w[2], null, true).Id);
                    else if (w[0] == "share" && w.Length == 3 && cloud.Locks.TryGetValue(w[1], out Lock l) && cloud.ByEmail(w[2]) is User u) l.Roles[u.Id] = "USER";
                    else Console.WriteLine("? user <e-mail> <display name> | share <lock id> <e-mail>");
                }
            }
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }
    }
}
