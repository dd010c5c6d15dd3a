// Stand-in for the SeerWS web-service host (the maker's server program, not in the repo and not rebuilt): an HttpListener
// on 127.0.0.1:<port>/SeerWS/ answering, by operation name, the SOAP calls of the proxies (Signals.asmx, Security.asmx,
// Internal/Security.asmx) with the server managers of 037 (SecurityLib.Server.CSecurityManager, UserModel.Server.CUserManager).
// A caller is named by HTTP Basic credentials (a call without them is answered 401 with the challenge, once its body is read)
// and its call runs under that user's principal; the calls one server makes to the others (Internal/Security.asmx,
// ForceServerRefreshUserModel) come without credentials. Logins are the host's own
// record (online users, last login time). Usage: SeerWS.exe [port, default 50000 as in the proxies and Farm/Servers]
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.IO;
using System.Net;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using Seer.BaseLibCS;
using Seer.Events;
using SecurityLib;
using SecurityLib.Server;
using UserModel;
using UserModel.Server;

namespace SeerWS
{
    static class Program
    {
        const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly CSecurityManager Sec = CSecurityManager.GetSecurityManager();
        static readonly CUserManager Users = CUserManager.GetUserManager();
        static readonly Dictionary<string, DateTime> Logins = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);
        static readonly string[] FromServers =
            { "GetToken", "NoteTokensInvalid", "NotePrincipalChange", "NoteResourceChange", "NotifyClientsOfLegacySecurityChange", "NoteActiveProfileChange", "ForceServerRefreshUserModel" };

        /// <summary>One SOAP call: its operation element, and the token of the caller (Guid.Empty for a server's call).</summary>
        class Call
        {
            public XElement Element;
            public Guid Token;
            public T Arg<T>(string name)
            {
                var e = Element.Element(Element.Name.Namespace + name);
                return e == null ? default(T) : (T)new XmlSerializer(typeof(T), new XmlRootAttribute(name) { Namespace = Element.Name.NamespaceName }).Deserialize(e.CreateReader());
            }
        }

        static readonly Dictionary<string, Func<Call, object>> Operations = new Dictionary<string, Func<Call, object>>
        {
            // Signals.asmx
            { "GetSecurityModel", c => Sec.GetSecurityModel() },
            { "GetPrincipalClaims", c => Sec.GetPrincipalClaims(c.Arg<Guid[]>("ids"), c.Arg<int>("profileId")) },
            { "GetResourcePermissions", c => Sec.GetResourcePermissions(c.Arg<Guid[]>("ids"), c.Arg<int>("profileId")) },
            { "GetGroupResources", c => Sec.GetGroupResources().ToArray() },
            { "SaveSecurityProfiles", c => { Sec.SaveProfileChanges(c.Arg<DataTable>("profiles")); return null; } },
            { "SetActiveProfileID", c => SetActiveProfile(c.Arg<int>("profileId")) },
            { "GetSettingPair", c => ConfigUtils.GetSettingGlobal(c.Arg<string>("section"), c.Arg<string>("key"), c.Arg<string>("defaultValue")) },
            { "FeatureExists", c => Operations.ContainsKey(c.Arg<string>("feature")) },
            { "GetUserModel", c => Users.GetUserModel() },
            { "UpdateUserModel", c => { Users.UpdateUserModel(c.Arg<DataSet>("changes")); return true; } },
            { "ForceServerRefreshUserModel", c => { Users.Refresh(); return null; } },
            { "SearchActiveDirectory", c => new ActiveDirectorySearcher().Search(new ActiveDirectorySearchCriteria(c.Arg<string>("search"),
                c.Arg<bool>("exact"), c.Arg<bool>("users"), c.Arg<bool>("groups"), c.Arg<int>("max"))).Entries },
            { "GetOnlineUsersForAlarm", c => { lock (Logins) return Logins.Keys.ToArray(); } },
            { "GetLastLoginTime", c => LastLoginTimes() },
            // Security.asmx
            { "GetSerializedToken", c => Sec.GetSerializedToken(c.Token) },
            { "GetUserSerializedToken", c => Sec.GetSerializedToken(Sec.GetTokenId(c.Arg<string>("username"))) },
            { "MakeClaims", c => MakeClaims(c.Arg<SecurityClaimDS.ClaimTableDataTable>("claimTable")) },
            // Internal/Security.asmx
            { "GetToken", c => Sec.GetSerializedToken(c.Arg<Guid>("tokenId")) },
            { "NoteTokensInvalid", c => { Sec.NoteTokensInvalid(c.Arg<Guid[]>("tokenIds")); return null; } },
            { "NotePrincipalChange", c => { Sec.NotePrincipalChange(c.Arg<Guid[]>("principalIds")); return null; } },
            { "NoteResourceChange", c => { Sec.NoteResourceChange(c.Arg<Guid[]>("resourceIds")); return null; } },
            { "NotifyClientsOfLegacySecurityChange", c => { Sec.NotifyClientsOfLegacySecurityChange(c.Arg<Guid>("securityID"), c.Arg<string>("XML")); return null; } },
            { "NoteActiveProfileChange", c => { Sec.NoteActiveProfileChange(c.Arg<int>("profileId")); return null; } },
        };

        /// <summary>The switch of the active profile, then the service event that the host publishes for it, on which the
        /// security manager drops the principals it holds for the old profile.</summary>
        static object SetActiveProfile(int profileId)
        {
            Sec.SetActiveProfile(profileId);
            EventBroker.Instance.GetEvent<ServiceEvent>().Publish(new ServiceEventArgs(ServiceEvent.ChangedSecurityProfile, profileId));
            return null;
        }

        static object MakeClaims(SecurityClaimDS.ClaimTableDataTable claims)
        {
            var maker = new ClaimMaker();
            foreach (var c in claims.GetRows())
                maker.MakeClaim(c.PrincipalID, c.ResourceID, c.ProfileID, c.RightID, (Permission)c.Permission);
            maker.Save();
            return null;
        }

        static DataTable LastLoginTimes()
        {
            var table = new DataTable("LastLoginTime");
            table.Columns.Add("guid", typeof(Guid));
            table.Columns.Add("lastlogintime", typeof(string));
            lock (Logins)
                foreach (var login in Logins)
                {
                    var user = Users.GetUser(login.Key);
                    if (user != null) table.Rows.Add(user.SecurityId, login.Value.ToString());
                }
            return table;
        }

        static string Operation(HttpListenerRequest request)
        {
            var action = (request.Headers["SOAPAction"] ?? string.Empty).Trim('"');
            return action.Substring(action.LastIndexOf('/') + 1);
        }

        static void Answer(HttpListenerContext ctx)
        {
            object result = null;
            string fault = null, method = Operation(ctx.Request), ns = string.Empty;
            try
            {
                var call = new Call { Element = XDocument.Load(ctx.Request.InputStream).Descendants(XName.Get("Body", Soap)).Elements().First() };
                ns = call.Element.Name.NamespaceName;
                Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity(string.Empty), new string[0]);
                // Operations in FromServers are served without credentials, whoever sends them;
                // their Token stays Guid.Empty and the principal stays the anonymous one set
                // above.
                if (!FromServers.Contains(method))
                {
                    var basic = ctx.Request.Headers["Authorization"];
                    if (basic == null || !basic.StartsWith("Basic "))
                    {
                        ctx.Response.StatusCode = 401;
                        ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=\"SeerWS\"");
                        ctx.Response.Close();
                        return;
                    }
                    var user = Encoding.UTF8.GetString(Convert.FromBase64String(basic.Substring(6))).Split(new[] { ':' }, 2);
                    call.Token = Sec.Authenticate(new Credentials(user[0], user[1]));
                    Thread.CurrentPrincipal = new SeerPrincipal(new GenericIdentity(user[0]), Sec.GetSerializedToken(call.Token).GetPrincipalToken());
                    // Only GetSerializedToken records a login, and nothing here ever removes an
                    // entry, so every user who has fetched a token since start counts as online.
                    if (method == "GetSerializedToken") lock (Logins) Logins[user[0]] = DateTime.Now;
                }
                Func<Call, object> operation;
                if (!Operations.TryGetValue(method, out operation)) throw new NotSupportedException(method);
                result = operation(call);
            }
            catch (Exception e) { fault = e.Message; }
            ctx.Response.StatusCode = fault == null ? 200 : 500;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            using (var w = XmlWriter.Create(ctx.Response.OutputStream))
            {
                w.WriteStartElement("soap", "Envelope", Soap);
                w.WriteStartElement("soap", "Body", Soap);
                if (fault != null)
                {
                    w.WriteStartElement("soap", "Fault", Soap);
                    // Every failure, including an unknown operation, is answered as soap:Server
                    // with the exception's message and an empty detail.
                    w.WriteElementString("faultcode", "soap:Server");
                    w.WriteElementString("faultstring", fault);
                    w.WriteElementString("detail", string.Empty);
                }
                else
                {
                    w.WriteStartElement(method + "Response", ns);
                    if (result != null)
                        new XmlSerializer(result.GetType(), new XmlRootAttribute(method + "Result") { Namespace = ns }).Serialize(w, result);
                }
                w.WriteEndDocument();
            }
            ctx.Response.Close();
        }

        static void Main(string[] args)
        {
            var url = "http://127.0.0.1:" + (args.Length > 0 ? args[0] : "50000") + "/SeerWS/";
            var listener = new HttpListener();
            listener.Prefixes.Add(url);
            listener.Start();
            Console.WriteLine("SeerWS stand-in listening on " + url);
            while (true)
            {
                var ctx = listener.GetContext();
                // A client that went away before its answer was written gets none; the host serves on.
                ThreadPool.QueueUserWorkItem(_ => { try { Answer(ctx); } catch (IOException) { } catch (HttpListenerException) { } });
            }
        }
    }
}
