/*
 * Sends one SOAP 1.2 operation to the door service router over HTTP and returns the answer element
 * from the reply body. The constructor fixes the endpoint, the interface name, whether to add a
 * WS-Security header, the credential callbacks and the timeout. Call then does everything per
 * operation: it builds the addressing header and envelope, posts it synchronously and reads the
 * reply, whether the HTTP status is a success or an error. A SOAP fault in the reply becomes a
 * DsrFaultException carrying the operation name.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace ISAssaAbloy
{
    /// <summary>
    /// One interface of the door service router (AccessControlInterface or ManagementInterface): SOAP 1.2 with
    /// WS-Addressing over HTTP(S). An operation is posted as &lt;ns2:op&gt; with unqualified parameter elements; the
    /// answer is the body's &lt;ns2:opResponse&gt;. A SOAP fault is thrown as DsrFaultException.
    /// </summary>
    internal class DsrSoapClient
    {
        /// <summary>
        /// Namespace bound to the ns2 prefix for operation elements; its name also starts every
        /// action URI.
        /// </summary>
        internal static readonly XNamespace DSR = "http://xml.assaabloy.com/dsr/2.0";
        internal static readonly XNamespace SOAP = "http://www.w3.org/2003/05/soap-envelope";
        internal static readonly XNamespace WSA = "http://www.w3.org/2005/08/addressing";
        /// <summary>
        /// Used only when the client is built with wsSecurity set.
        /// </summary>
        private static readonly XNamespace WSSE = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";

        private readonly string _url;
        private readonly string _interface;
        private readonly bool _wsSecurity;
        /// <summary>
        /// Credentials are delegates, so each Call reads their current values rather than values
        /// fixed at construction.
        /// </summary>
        private readonly Func<string> _username;
        private readonly Func<string> _password;

        /// <summary>
        /// Applied both to waiting for the response and to each stream read or write; it may be
        /// changed between calls.
        /// </summary>
        internal int TimeoutMilliseconds { get; set; }

        internal DsrSoapClient(string url, string interfaceName, bool wsSecurity, Func<string> username, Func<string> password, int timeoutMinutes)
        {
            _url = url;
            _interface = interfaceName;
            _wsSecurity = wsSecurity;
            _username = username;
            _password = password;
            // Minutes become milliseconds with a floor of one minute: 0 or a negative value gives
            // 60000, and 5 gives 300000.
            TimeoutMilliseconds = Math.Max(1, timeoutMinutes) * 60000;
        }

        internal XElement Call(string operation, params object[] parameters)
        {
            // Action URI is the DSR namespace, the interface name and the operation plus
            // "Request", e.g. ".../AccessControlInterface/FooRequest" for operation "Foo".
            string action = string.Format("{0}/{1}/{2}Request", DSR.NamespaceName, _interface, operation);
            XElement header = new XElement(SOAP + "Header",
                new XElement(WSA + "Action", action),
                new XElement(WSA + "MessageID", "urn:uuid:" + Guid.NewGuid().ToString()),
                new XElement(WSA + "To", _url));
            if (_wsSecurity)
            {
                // A null username or password becomes an empty element rather than omitting the
                // token.
                header.Add(new XElement(WSSE + "Security", new XElement(WSSE + "UsernameToken",
                    new XElement(WSSE + "Username", _username() ?? string.Empty),
                    new XElement(WSSE + "Password", _password() ?? string.Empty))));
            }
            // The operation element is in the DSR namespace, and the parameters go in unchanged as
            // its children, so the caller must build them unqualified.
            XDocument envelope = new XDocument(new XElement(SOAP + "Envelope",
                new XAttribute(XNamespace.Xmlns + "soap", SOAP.NamespaceName),
                new XAttribute(XNamespace.Xmlns + "ns2", DSR.NamespaceName),
                header,
                new XElement(SOAP + "Body", new XElement(DSR + operation, parameters))));

            // Content length is taken from the UTF-8 bytes, not the string length, so non-ASCII
            // parameters are counted correctly.
            byte[] payload = Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting));
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
            request.Method = "POST";
            // SOAP 1.2 carries the action as a parameter of the content type, repeated here
            // alongside the wsa:Action header.
            request.ContentType = "application/soap+xml; charset=utf-8; action=\"" + action + "\"";
            request.Timeout = TimeoutMilliseconds;
            request.ReadWriteTimeout = TimeoutMilliseconds;
            // Each call opens its own connection instead of reusing a pooled one.
            request.KeepAlive = false;
            request.ContentLength = payload.Length;
            using (Stream s = request.GetRequestStream())
            {
                s.Write(payload, 0, payload.Length);
            }

            string text;
            try
            {
                using (WebResponse response = request.GetResponse())
                using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                {
                    text = reader.ReadToEnd();
                }
            }
            catch (WebException ex) when (ex.Response != null)
            {
                using (StreamReader reader = new StreamReader(ex.Response.GetResponseStream()))
                {
                    text = reader.ReadToEnd();
                }
            }

            XElement body = XDocument.Parse(text).Root.Element(SOAP + "Body");
            XElement fault = body.Element(SOAP + "Fault");
            if (fault != null)
            {
                // The message is the first soap:Text under the fault, normally the Reason text, or
                // the fault's whole text content when there is none.
                throw new DsrFaultException(operation, fault.Descendants(SOAP + "Text").Select(t => t.Value).FirstOrDefault() ?? fault.Value);
            }
            // The first child of Body is the opResponse; an empty Body yields an empty opResponse
            // element so callers need no null check.
            return body.Elements().FirstOrDefault() ?? new XElement(DSR + (operation + "Response"));
        }
    }

    /// <summary>
    /// Message reads "operation: reason".
    /// </summary>
    internal class DsrFaultException : Exception
    {
        internal DsrFaultException(string operation, string reason) : base(operation + ": " + reason) { }
    }
}
