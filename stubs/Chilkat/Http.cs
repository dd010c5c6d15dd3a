// Stand-in for the Chilkat .NET library (no registry serves it): Global, Http, HttpRequest and HttpResponse with
// only the members that 008, 010, 021, 028, 034 and 035 call, sending real requests with the framework's
// HttpWebRequest. The unlock calls make no key and answer as an unlicensed copy does: false.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace Chilkat
{
    /// <summary>
    /// Sends real HTTP requests for the Chilkat Global, Http, HttpRequest and HttpResponse classes
    /// through the framework's HttpWebRequest. An HttpRequest only collects parameters, headers,
    /// files and an optional body. SynchronousRequest and the Post, Put and Quick methods turn
    /// these into a URL and a body and pass them to Send. Send applies the Http object's standing
    /// headers first and then the request's own headers. It fills LastStatus, LastMethodSuccess,
    /// LastErrorText and ConnectFailReason, and returns null when the connection or transfer fails.
    /// </summary>
    public class Global
    {
        public string LastErrorText { get; private set; } = "";

        /// <summary>
        /// Returns false for every unlock code. The Chilkat library instead accepts any string,
        /// starts its 30-day trial and returns true.
        /// </summary>
        public bool UnlockBundle(string unlockCode)
        {
            LastErrorText = Http.NotUnlocked;
            return false;
        }
    }

    public class HttpResponse
    {
        public int StatusCode { get; internal set; }
        public string BodyStr { get; internal set; } = "";
    }

    public class HttpRequest
    {
        internal readonly List<KeyValuePair<string, string>> Params = new List<KeyValuePair<string, string>>();
        internal readonly List<KeyValuePair<string, string>> Headers = new List<KeyValuePair<string, string>>();
        internal readonly List<KeyValuePair<string, string>> Files = new List<KeyValuePair<string, string>>();
        internal byte[] Body;

        public string HttpVerb { get; set; } = "GET";
        public string Path { get; set; } = "/";
        public string ContentType { get; set; } = "";

        public void AddParam(string name, string value) => Params.Add(new KeyValuePair<string, string>(name, value));

        public void AddHeader(string name, string value) => Headers.Add(new KeyValuePair<string, string>(name, value));

        public bool LoadBodyFromString(string bodyStr, string charset)
        {
            Body = Encoding.GetEncoding(string.IsNullOrEmpty(charset) ? "utf-8" : charset).GetBytes(bodyStr ?? "");
            return true;
        }

        /// <summary>Adds a file part under the form field name; the file is read when the request is sent.</summary>
        public bool AddFileForUpload(string name, string filePath)
        {
            if (!File.Exists(filePath)) return false;
            Files.Add(new KeyValuePair<string, string>(name, filePath));
            return true;
        }
    }

    public class Http
    {
        internal const string NotUnlocked = "No unlock code: this replacement of the library is not licensed, so it reports the unlock as failed.";
        readonly Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string Login { get; set; } = "";
        public string Password { get; set; } = "";
        public bool BasicAuth { get; set; }
        public bool DigestAuth { get; set; }
        public string Accept { get; set; } = "*/*";
        /// <summary>Seconds.</summary>
        public int ConnectTimeout { get; set; } = 30;
        /// <summary>Seconds.</summary>
        public int ReadTimeout { get; set; } = 30;
        public int LastStatus { get; private set; }
        /// <summary>0 when connected; 2 DNS failed, 4 aborted, 6 connect timed out, 7 refused or failed, 100 TLS error,
        /// 106 server certificate rejected.</summary>
        public int ConnectFailReason { get; private set; }
        public string LastErrorText { get; private set; } = "";
        public bool LastMethodSuccess { get; private set; }

        /// <summary>
        /// Likewise fails for any code, whereas Chilkat's UnlockComponent starts the trial and
        /// returns true.
        /// </summary>
        public bool UnlockComponent(string unlockCode)
        {
            LastErrorText = NotUnlocked;
            return false;
        }

        /// <summary>Sets a header sent with every later request of this object.</summary>
        public void SetRequestHeader(string headerFieldName, string headerFieldValue)
        {
            headers[headerFieldName] = headerFieldValue;
            LastMethodSuccess = true;
        }

        public void AddQuickHeader(string headerFieldName, string headerFieldValue) => SetRequestHeader(headerFieldName, headerFieldValue);

        public string QuickGetStr(string url) => Send("GET", url, null, null, null)?.BodyStr;

        public string QuickDeleteStr(string url) => Send("DELETE", url, null, null, null)?.BodyStr;

        public HttpResponse PostJson(string url, string jsonText) => PostJson2(url, "application/json", jsonText);

        public HttpResponse PostJson2(string url, string contentType, string jsonText) =>
            Send("POST", url, Encoding.UTF8.GetBytes(jsonText ?? ""), contentType, null);

        /// <summary>
        /// The md5 and gzip arguments are ignored. When md5 is true, Chilkat adds a Content-MD5
        /// header. When gzip is true, it compresses the body and sends a Content-Encoding header.
        /// </summary>
        public string PostBinary(string url, byte[] byteData, string contentType, bool md5, bool gzip) =>
            Send("POST", url, byteData ?? new byte[0], contentType, null)?.BodyStr;

        /// <summary>
        /// The md5 and gzip arguments are ignored here as well, unlike in Chilkat.
        /// </summary>
        public string PutText(string url, string textData, string charset, string contentType, bool md5, bool gzip) =>
            Send("PUT", url, Encoding.GetEncoding(string.IsNullOrEmpty(charset) ? "utf-8" : charset).GetBytes(textData ?? ""), contentType, null)?.BodyStr;

        /// <summary>POSTs the request's parameters URL-encoded to url, with the request's headers.</summary>
        public HttpResponse PostUrlEncoded(string url, HttpRequest req) =>
            Send("POST", url, Encoding.UTF8.GetBytes(FormEncode(req.Params)), "application/x-www-form-urlencoded", req.Headers);

        /// <summary>Sends req to domain:port: parameters go into the query of a GET or DELETE without body, else into a
        /// URL-encoded or (with files, or a multipart content type) multipart body, unless a body was loaded.</summary>
        public HttpResponse SynchronousRequest(string domain, int port, bool ssl, HttpRequest req)
        {
            string verb = (req.HttpVerb ?? "GET").ToUpperInvariant();
            string url = $"{(ssl ? "https" : "http")}://{domain}:{port}/{(req.Path ?? "").TrimStart('/')}";
            byte[] body = req.Body;
            string contentType = req.ContentType;
            bool noBody = verb == "GET" || verb == "HEAD" || (verb == "DELETE" && body == null);
            if (req.Params.Count > 0 && noBody)
                url += (url.Contains("?") ? "&" : "?") + FormEncode(req.Params);
            else if (body == null && (req.Files.Count > 0 || (contentType ?? "").StartsWith("multipart/", StringComparison.OrdinalIgnoreCase)))
                body = Multipart(req, out contentType);
            else if (body == null && req.Params.Count > 0)
                body = Encoding.UTF8.GetBytes(FormEncode(req.Params));
            if (noBody) body = null;
            else if (body == null) body = new byte[0];
            return Send(verb, url, body, contentType, req.Headers);
        }

        static string FormEncode(IEnumerable<KeyValuePair<string, string>> values) =>
            string.Join("&", values.Select(p => Uri.EscapeDataString(p.Key ?? "") + "=" + Uri.EscapeDataString(p.Value ?? "")));

        static byte[] Multipart(HttpRequest req, out string contentType)
        {
            string boundary = "------------" + Guid.NewGuid().ToString("N");
            contentType = "multipart/form-data; boundary=" + boundary;
            var ms = new MemoryStream();
            void Write(string s) { var b = Encoding.UTF8.GetBytes(s); ms.Write(b, 0, b.Length); }
            foreach (var p in req.Params)
                Write($"--{boundary}\r\nContent-Disposition: form-data; name=\"{p.Key}\"\r\n\r\n{p.Value}\r\n");
            foreach (var f in req.Files)
            {
                string ext = System.IO.Path.GetExtension(f.Value).ToLowerInvariant();
                string type = ext == ".jpg" || ext == ".jpeg" ? "image/jpeg" : ext == ".png" ? "image/png" : ext == ".gif" ? "image/gif" : "application/octet-stream";
                Write($"--{boundary}\r\nContent-Disposition: form-data; name=\"{f.Key}\"; filename=\"{System.IO.Path.GetFileName(f.Value)}\"\r\nContent-Type: {type}\r\n\r\n");
                var data = File.ReadAllBytes(f.Value);
                ms.Write(data, 0, data.Length);
                Write("\r\n");
            }
            Write($"--{boundary}--\r\n");
            return ms.ToArray();
        }

        static void SetHeader(HttpWebRequest req, string name, string value)
        {
            switch (name.ToLowerInvariant())
            {
                case "accept": req.Accept = value; break;
                case "content-type": req.ContentType = value; break;
                case "user-agent": req.UserAgent = value; break;
                case "referer": req.Referer = value; break;
                case "host": req.Host = value; break;
                case "expect": req.Expect = value; break;
                case "connection": case "content-length": case "transfer-encoding": break;
                default: req.Headers[name] = value; break;
            }
        }

        /// <summary>Sends one request. Any HTTP status gives a response (LastMethodSuccess only below 400); a failure to
        /// connect or transfer gives null, with ConnectFailReason and LastErrorText set.</summary>
        HttpResponse Send(string method, string url, byte[] body, string contentType, List<KeyValuePair<string, string>> requestHeaders)
        {
            LastStatus = 0;
            ConnectFailReason = 0;
            LastErrorText = "";
            LastMethodSuccess = false;
            HttpWebResponse resp = null;
            try
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12 | SecurityProtocolType.Tls11;
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = method;
                req.Timeout = Math.Max(1, ConnectTimeout + ReadTimeout) * 1000;
                req.ReadWriteTimeout = Math.Max(1, ReadTimeout) * 1000;
                req.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
                // Server certificates are not checked, as the library does unless told to.
                req.ServerCertificateValidationCallback = (s, c, ch, e) => true;
                req.Accept = Accept;
                if (!string.IsNullOrEmpty(Login))
                {
                    if (BasicAuth)
                        req.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(Login + ":" + Password));
                    else if (DigestAuth)
                        req.Credentials = new CredentialCache { { new Uri(url), "Digest", new NetworkCredential(Login, Password) } };
                    else
                        req.Credentials = new NetworkCredential(Login, Password);
                }
                foreach (var h in headers) SetHeader(req, h.Key, h.Value);
                if (requestHeaders != null) foreach (var h in requestHeaders) SetHeader(req, h.Key, h.Value);
                if (body != null)
                {
                    if (!string.IsNullOrEmpty(contentType)) req.ContentType = contentType;
                    req.ContentLength = body.Length;
                    using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
                }
                try { resp = (HttpWebResponse)req.GetResponse(); }
                catch (WebException ex) when (ex.Response is HttpWebResponse r) { resp = r; }
                var result = new HttpResponse { StatusCode = (int)resp.StatusCode };
                string charset = string.IsNullOrEmpty(resp.CharacterSet) ? "utf-8" : resp.CharacterSet;
                Encoding enc;
                try { enc = Encoding.GetEncoding(charset); } catch (ArgumentException) { enc = Encoding.UTF8; }
                using (var rs = resp.GetResponseStream())
                using (var reader = new StreamReader(rs, enc)) result.BodyStr = reader.ReadToEnd();
                LastStatus = result.StatusCode;
                LastMethodSuccess = LastStatus < 400;
                if (!LastMethodSuccess) LastErrorText = $"HTTP status {LastStatus} {resp.StatusDescription}";
                return result;
            }
            catch (WebException ex)
            {
                switch (ex.Status)
                {
                    case WebExceptionStatus.NameResolutionFailure: ConnectFailReason = 2; break;
                    case WebExceptionStatus.RequestCanceled: ConnectFailReason = 4; break;
                    case WebExceptionStatus.Timeout: ConnectFailReason = 6; break;
                    case WebExceptionStatus.ConnectFailure: ConnectFailReason = 7; break;
                    case WebExceptionStatus.SecureChannelFailure: ConnectFailReason = 100; break;
                    case WebExceptionStatus.TrustFailure: ConnectFailReason = 106; break;
                }
                LastErrorText = $"{method} {url}: {ex.Status}: {ex.Message}";
                return null;
            }
            catch (Exception ex)
            {
                LastErrorText = $"{method} {url}: {ex.Message}";
                return null;
            }
            finally
            {
                resp?.Close();
            }
        }
    }
}
