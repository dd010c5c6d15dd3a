// Stand-in for the platform SDK's log-in and configuration types (VideoOS.Platform / VideoOS.Platform.SDK), written from
// the callers in 029_ISMilestone: servers are added with credentials, logged in to over HTTP, and their cameras listed.
// The management server itself is not rebuilt: VmsStandIn (below) answers in its place.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

namespace VideoOS.Platform
{
    public enum FolderType { No, SystemDefined, UserDefined }
    public enum HasChildren { No, Yes, Unknown }

    public static class Kind
    {
        public static readonly Guid Camera = new Guid("5135ba21-f1dc-4321-806a-6ce2017343c0");
    }

    public class ServerId
    {
        public string ServerHostname { get; set; }
        public Uri Uri { get; set; }
    }

    public class FQID
    {
        public ServerId ServerId { get; set; }
        public Guid ObjectId { get; set; }
        public Guid Kind { get; set; }
        public FolderType FolderType { get; set; }
    }

    public class Item
    {
        internal readonly List<Item> Children = new List<Item>();
        public string Name { get; set; }
        public FQID FQID { get; set; }
        public HasChildren HasChildren { get { return Children.Count > 0 ? HasChildren.Yes : HasChildren.No; } }
        public List<Item> GetChildren() { return new List<Item>(Children); }
    }

    /// <summary>Items of the servers that are logged in: per server one folder holding the cameras the server lists.</summary>
    public class Configuration
    {
        public static Configuration Instance { get; } = new Configuration();

        public List<Item> GetItemsByKind(Guid kind)
        {
            var items = new List<Item>();
            // Any kind but Camera gives an empty list in this stub, while the platform's
            // Configuration also returns items of other kinds.
            if (kind != Kind.Camera) return items;
            foreach (var server in SDK.Environment.LoggedIn())
            {
                var serverId = new ServerId { ServerHostname = server.Key.Host, Uri = server.Key };
                var folder = new Item { Name = server.Key.Host, FQID = new FQID { ServerId = serverId, Kind = kind, FolderType = FolderType.SystemDefined } };
                foreach (string line in SDK.Environment.Get(server.Key, server.Value, "cameras").Split('\n').Where(l => l.Contains("|")))
                {
                    string[] f = line.TrimEnd('\r').Split(new[] { '|' }, 2);
                    folder.Children.Add(new Item { Name = f[1], FQID = new FQID { ServerId = serverId, ObjectId = new Guid(f[0]), Kind = kind, FolderType = FolderType.No } });
                }
                items.Add(folder);
            }
            return items;
        }
    }
}

namespace VideoOS.Platform.Login
{
    public static class Util
    {
        public static CredentialCache BuildCredentialCache(Uri uri, string userName, string password, string authType)
        {
            var cache = new CredentialCache();
            cache.Add(uri, authType, new NetworkCredential(userName, password));
            return cache;
        }
    }
}

namespace VideoOS.Platform.SDK.Platform
{
    public class InvalidCredentialsMIPException : Exception { public InvalidCredentialsMIPException(string m) : base(m) { } }
    public class ServerNotFoundMIPException : Exception { public ServerNotFoundMIPException(string m) : base(m) { } }
    public class LoginFailedInternalMIPException : Exception { public LoginFailedInternalMIPException(string m) : base(m) { } }
}

namespace VideoOS.Platform.SDK
{
    /// <summary>The SDK's servers: AddServer keeps the credentials, Login asks the server over HTTP ("login").</summary>
    public static class Environment
    {
        static readonly Dictionary<Uri, CredentialCache> Added = new Dictionary<Uri, CredentialCache>();
        static readonly HashSet<Uri> Logged = new HashSet<Uri>();

        /// <summary>
        /// Initialize does nothing in this stub, while the SDK's Environment.Initialize sets up the
        /// platform environment that must exist before servers are added.
        /// </summary>
        public static void Initialize() { }

        /// <summary>
        /// masterOnly is ignored in this stub; in the SDK it limits the log-in to the master site
        /// and leaves out its federated child sites.
        /// </summary>
        public static void AddServer(Uri uri, CredentialCache credentials, bool masterOnly)
        {
            lock (Added) Added[uri] = credentials;
        }

        public static void Login(Uri uri, bool masterOnly)
        {
            CredentialCache credentials;
            lock (Added)
                if (!Added.TryGetValue(uri, out credentials)) throw new Platform.ServerNotFoundMIPException("Server not added: " + uri);
            Get(uri, credentials, "login");
            lock (Added) Logged.Add(uri);
        }

        public static void RemoveServer(Uri uri)
        {
            lock (Added) { Added.Remove(uri); Logged.Remove(uri); }
        }

        internal static List<KeyValuePair<Uri, CredentialCache>> LoggedIn()
        {
            lock (Added) return Added.Where(a => Logged.Contains(a.Key)).ToList();
        }

        internal static string Get(Uri server, CredentialCache credentials, string path)
        {
            try
            {
                using (var web = new WebClient { Credentials = credentials, Encoding = Encoding.UTF8 })
                    return web.DownloadString(new Uri(server, path));
            }
            catch (WebException e) when (e.Response is HttpWebResponse r && r.StatusCode == HttpStatusCode.Unauthorized)
            {
                throw new Platform.InvalidCredentialsMIPException(e.Message);
            }
            catch (WebException e) when (e.Response == null)
            {
                throw new Platform.ServerNotFoundMIPException(e.Message);
            }
            catch (WebException e)
            {
                throw new Platform.LoginFailedInternalMIPException(e.Message);
            }
        }
    }

    /// <summary>
    /// Plain stand-in for the management server on 127.0.0.1:port: Basic credentials; "login" answers the server's name,
    /// "cameras" one line "id|name" per camera it was started with. Start: VideoOS.Platform.exe --vms port user password name...
    /// </summary>
    public sealed class VmsStandIn : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();
        readonly string _authorization;
        readonly List<string> _cameras;

        public VmsStandIn(int port, string user, string password, IEnumerable<string> cameraNames)
        {
            _authorization = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
            _cameras = cameraNames.Select(n => Guid.NewGuid() + "|" + n).ToList();
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext c;
                try { c = _listener.GetContext(); } catch (Exception) { return; }
                string path = c.Request.Url.AbsolutePath.Trim('/'), body = "";
                if (c.Request.Headers["Authorization"] != _authorization)
                {
                    c.Response.StatusCode = 401;
                    c.Response.AddHeader("WWW-Authenticate", "Basic realm=\"VMS\"");
                }
                else if (path == "login") body = Dns.GetHostName();
                else if (path == "cameras") body = string.Join("\n", _cameras);
                else c.Response.StatusCode = 404;
                byte[] data = Encoding.UTF8.GetBytes(body);
                c.Response.OutputStream.Write(data, 0, data.Length);
                c.Response.Close();
            }
        }

        public void Dispose() { _listener.Close(); }

        public static int Run(string[] args)
        {
            using (new VmsStandIn(int.Parse(args[1]), args[2], args[3], args.Skip(4)))
            {
                Console.WriteLine("VMS stand-in on 127.0.0.1:{0}; press Enter to stop.", args[1]);
                Console.ReadLine();
            }
            return 0;
        }
    }
}
