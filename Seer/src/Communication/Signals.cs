// Seer base library (the maker's own, in no registry): SOAP client side (base of the proxies, the Signals proxy of the
// SeerWS host, calls to the other servers of the farm) and the multicast notices. The SeerWS host's stand-in is stubs/SeerWS.
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using Seer.BaseLibCS;
using Seer.DirectoryServices.ActiveDirectory;

namespace Seer.BaseLibCS.Communication
{
    public class SeerSocketClientProtocol : SoapHttpClientProtocol
    {
        /// <summary>
        /// The endpoint is just the proxy's current Url.
        /// </summary>
        public string CurrentEndPoint { get { return Url; } }
    }
}

namespace Seer.BaseLibCS
{
    /// <summary>Runs a call on a web-service proxy of each server named in the setting Farm/Servers (comma-separated base URLs).</summary>
    public static class WebServiceInvoker<T> where T : SoapHttpClientProtocol, new()
    {
        private static IEnumerable<string> Servers(bool othersOnly)
        {
            var servers = ConfigUtils.GetSettingGlobal("Farm", "Servers", string.Empty)
                .Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim().TrimEnd('/'));
            var self = ConfigUtils.GetSettingGlobal("Farm", "Self", string.Empty).TrimEnd('/');
            // With othersOnly, entries equal to Farm/Self, ignoring case, are removed. Both
            // settings are read at once, but the filtering is deferred until enumeration.
            return othersOnly ? servers.Where(s => !string.Equals(s, self, StringComparison.OrdinalIgnoreCase)) : servers;
        }

        private static void Run(IEnumerable<string> servers, Func<T, object> call)
        {
            // ToList fixes the server list once, before any work is queued.
            foreach (var server in servers.ToList())
            {
                var proxy = new T();
                var url = new Uri(proxy.Url);
                proxy.Url = server + url.PathAndQuery;
                // Each server's call is queued separately and the method returns before any call
                // finishes. A call's return value is discarded, and its exception is only logged
                // with that server's Url.
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    try { call(proxy); }
                    catch (Exception e) { AILog.Log(LogLevels.logERROR, "WebServiceInvoker", proxy.Url + ": " + e.Message); }
                });
            }
        }

        /// <summary>
        /// Includes this server when it is listed in Farm/Servers.
        /// </summary>
        public static void ForAllServersAsync(Func<T, object> call) { Run(Servers(false), call); }
        /// <summary>
        /// Same as ForAllServersAsync, but without the entry matching Farm/Self.
        /// </summary>
        public static void ForOtherServersAsync(Func<T, object> call) { Run(Servers(true), call); }
    }

    /// <summary>Stand-in for the multicast notices to clients: it only logs them (no multicast network here).</summary>
    public static class MulticastUtils
    {
        public static void Multicast(Enum message, object argument = null)
        {
            // Writes the message and its argument to Trace only; nothing is sent on the network.
            Trace.WriteLine(string.Format("Multicast {0} {1}", message, argument));
        }
    }
}

namespace Seer.BaseLibCS.SeerWS
{
    /// <summary>The Signals proxy under the name most callers use.</summary>
    public class Signals : Seer.SeerWS.Signals
    {
        public Signals() { }
        /// <summary>
        /// Uses the given endpoint instead of the default one.
        /// </summary>
        public Signals(string url) : base(url) { }
    }
}

namespace Seer.SeerWS
{
    using Seer.BaseLibCS;

    /// <summary>SOAP proxy of the SeerWS Signals service (host stand-in: stubs/SeerWS).</summary>
    [WebServiceBinding(Name = "SignalsSoap", Namespace = Ns)]
    public class Signals : Seer.BaseLibCS.Communication.SeerSocketClientProtocol
    {
        private const string Ns = "http://webservices.ixtano.com/SeerWS/Signals";
        /// <summary>
        /// Default endpoint on the local host, used when no url is given.
        /// </summary>
        public Signals() { Url = "http://127.0.0.1:50000/SeerWS/Signals.asmx"; }
        public Signals(string url) { Url = url; }

        /// <summary>
        /// Invoke returns the response values as an array; slot 0 holds the method's return value.
        /// </summary>
        private object Call(string method, params object[] args) { return Invoke(method, args)[0]; }

        [SoapDocumentMethod(Ns + "/GetSecurityModel")] public DataSet GetSecurityModel(string user, string password) { return (DataSet)Call("GetSecurityModel", user, password); }
        [SoapDocumentMethod(Ns + "/GetPrincipalClaims")] public DataSet GetPrincipalClaims(string user, string password, Guid[] ids, int profileId) { return (DataSet)Call("GetPrincipalClaims", user, password, ids, profileId); }
        [SoapDocumentMethod(Ns + "/GetResourcePermissions")] public DataSet GetResourcePermissions(string user, string password, Guid[] ids, int profileId) { return (DataSet)Call("GetResourcePermissions", user, password, ids, profileId); }
        /// <summary>
        /// Methods with no return value call Invoke directly and ignore its result.
        /// </summary>
        [SoapDocumentMethod(Ns + "/SaveSecurityProfiles")] public void SaveSecurityProfiles(DataTable profiles) { Invoke("SaveSecurityProfiles", new object[] { profiles }); }
        [SoapDocumentMethod(Ns + "/GetSettingPair")] public string GetSettingPair(string user, string password, string scope, int id, string section, string key, string defaultValue) { return (string)Call("GetSettingPair", user, password, scope, id, section, key, defaultValue); }
        [SoapDocumentMethod(Ns + "/SetActiveProfileID")] public void SetActiveProfileID(int profileId) { Invoke("SetActiveProfileID", new object[] { profileId }); }
        [SoapDocumentMethod(Ns + "/FeatureExists")] public bool FeatureExists(string feature) { return (bool)Call("FeatureExists", feature); }
        [SoapDocumentMethod(Ns + "/GetGroupResources")] public Guid[] GetGroupResources() { return (Guid[])Call("GetGroupResources"); }
        [SoapDocumentMethod(Ns + "/GetOnlineUsersForAlarm")] public string[] GetOnlineUsersForAlarm() { return (string[])Call("GetOnlineUsersForAlarm"); }
        [SoapDocumentMethod(Ns + "/GetLastLoginTime")] public DataTable GetLastLoginTime(string user, string password) { return (DataTable)Call("GetLastLoginTime", user, password); }
        [SoapDocumentMethod(Ns + "/GetUserModel")] public DataSet GetUserModel(string user, string password) { return (DataSet)Call("GetUserModel", user, password); }
        [SoapDocumentMethod(Ns + "/UpdateUserModel")] public bool UpdateUserModel(string user, string password, DataSet changes) { return (bool)Call("UpdateUserModel", user, password, changes); }
        [SoapDocumentMethod(Ns + "/SearchActiveDirectory")] public DirectoryEntryInfo[] SearchActiveDirectory(string search, bool exact, bool users, bool groups, int max) { return (DirectoryEntryInfo[])Call("SearchActiveDirectory", search, exact, users, groups, max); }
        [SoapDocumentMethod(Ns + "/ForceServerRefreshUserModel")] public void ForceServerRefreshUserModel(Guid[] ids) { Invoke("ForceServerRefreshUserModel", new object[] { ids }); }
        /// <summary>
        /// To have the proxy disposed once the call completes, pass Utils.DeferredDisposeCallback
        /// as the callback and the proxy itself as the state.
        /// </summary>
        public IAsyncResult BeginForceServerRefreshUserModel(Guid[] ids, AsyncCallback callback, object state) { return BeginInvoke("ForceServerRefreshUserModel", new object[] { ids }, callback, state); }
    }
}

namespace SeerInterfaces
{
    using Seer.BaseLibCS.SeerWS;

    public interface ISignalsProvider
    {
        Signals Signals { get; }
        /// <summary>
        /// The returned AmbientValue disposes the Signals proxy when the AmbientValue itself is
        /// disposed.
        /// </summary>
        AmbientValue<Signals> GetAmbientSignals();
    }

    public static class SignalsProviderUtilities
    {
        /// <summary>
        /// Forwards to the provider; a null provider throws NullReferenceException.
        /// </summary>
        public static AmbientValue<Signals> GetAmbientSignals(ISignalsProvider provider) { return provider.GetAmbientSignals(); }
    }
}
