// Stand-in for the SeerWS web-service host (not in the repo): an HttpListener on 127.0.0.1 answering the SOAP calls of the
// client proxies (Signals, Security) by calling the server-side CSecurityManager; the caller is named by HTTP Basic credentials.
using System;
using System.Linq;
using System.Net;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using Seer.BaseLibCS;
using Seer.BaseLibCS.SeerWS;
using SecurityLib.Interfaces;
using SeerInterfaces;

namespace CSharpTests.SecurityLib037
{
    class SeerWSHost : IDisposable, ISignalsProvider, ISecurityWSProvider
    {
        readonly HttpListener m_listener = new HttpListener();
        readonly SecurityLib.Server.CSecurityManager m_sec;
        readonly string m_url;
        public NetworkCredential Credential;

        public SeerWSHost(SecurityLib.Server.CSecurityManager sec, int port)
        {
            m_sec = sec;
            m_url = "http://127.0.0.1:" + port + "/SeerWS/";
            m_listener.Prefixes.Add(m_url);
            m_listener.AuthenticationSchemes = AuthenticationSchemes.Basic;
            m_listener.Start();
            m_listener.BeginGetContext(OnContext, null);
        }

        public Signals Signals { get { return new Signals(m_url + "Signals.asmx") { Credentials = Credential }; } }
        public AmbientValue<Signals> GetAmbientSignals() { return new AmbientValue<Signals>(Signals); }
        public SecurityLib.Proxy.Security.Security SecurityWS
        {
            get { return new SecurityLib.Proxy.Security.Security { Url = m_url + "Security.asmx", Credentials = Credential }; }
        }

        void OnContext(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = m_listener.EndGetContext(ar); m_listener.BeginGetContext(OnContext, null); }
            catch (Exception) { return; }
            var action = ctx.Request.Headers["SOAPAction"].Trim('"');
            string ns = action.Substring(0, action.LastIndexOf('/')), method = action.Substring(ns.Length + 1);
            var call = XDocument.Load(ctx.Request.InputStream).Descendants(XName.Get(method, ns)).First();
            Func<string, string> arg = n => (string)call.Element(XName.Get(n, ns));
            Func<Guid[]> ids = () => call.Element(XName.Get("ids", ns)).Elements().Select(e => Guid.Parse(e.Value)).ToArray();
            object result = null;
            string fault = null;
            try
            {
                var user = (HttpListenerBasicIdentity)ctx.User.Identity;
                switch (method)
                {
                    case "GetSecurityModel": result = m_sec.GetSecurityModel(); break;
                    case "GetSettingPair": result = ConfigUtils.GetSettingGlobal(arg("section"), arg("key"), arg("defaultValue")); break;
                    case "GetPrincipalClaims": result = m_sec.GetPrincipalClaims(ids(), int.Parse(arg("profileId"))); break;
                    case "GetResourcePermissions": result = m_sec.GetResourcePermissions(ids(), int.Parse(arg("profileId"))); break;
                    case "GetSerializedToken": result = m_sec.GetSerializedToken(m_sec.Authenticate(new Credentials(user.Name, user.Password))); break;
                    case "MakeClaims":
                        var maker = new SecurityLib.Server.ClaimMaker();
                        foreach (var c in ((SecurityLib.SecurityClaimDS.ClaimTableDataTable)new XmlSerializer(typeof(SecurityLib.SecurityClaimDS.ClaimTableDataTable),
                            new XmlRootAttribute("claimTable") { Namespace = ns }).Deserialize(call.Element(XName.Get("claimTable", ns)).CreateReader())).GetRows())
                            maker.MakeClaim(c.PrincipalID, c.ResourceID, c.ProfileID, c.RightID, (SecurityLib.Permission)c.Permission);
                        maker.Save();
                        break;
                    case "GetUserModel": result = UserModel.Server.CUserManager.GetUserManager().GetUserModel(); break;
                    case "UpdateUserModel":
                        var changes = (System.Data.DataSet)new XmlSerializer(typeof(System.Data.DataSet), new XmlRootAttribute("changes") { Namespace = ns })
                            .Deserialize(call.Element(XName.Get("changes", ns)).CreateReader());
                        UserModel.Server.CUserManager.GetUserManager().UpdateUserModel(changes);
                        result = true;
                        break;
                    default: throw new NotSupportedException(method);
                }
            }
            catch (Exception e) { fault = e.Message; }
            const string soap = "http://schemas.xmlsoap.org/soap/envelope/";
            ctx.Response.StatusCode = fault == null ? 200 : 500;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            using (var w = XmlWriter.Create(ctx.Response.OutputStream))
            {
                w.WriteStartElement("soap", "Envelope", soap);
                w.WriteStartElement("soap", "Body", soap);
                if (fault != null)
                {
                    w.WriteStartElement("soap", "Fault", soap);
                    w.WriteElementString("faultcode", "soap:Server");
                    w.WriteElementString("faultstring", fault);
                    w.WriteElementString("detail", "");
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

        public void Dispose() { m_listener.Close(); }
    }
}
