/*
 * Helpers for controllers that talk to devices over HTTP through the Chilkat.Http client. Two
 * overloads build their own client per call from Username and AdminPassword, with digest
 * authentication and the given timeouts. The others take a client the caller has already
 * configured and reuse it, reading its LastStatus and ConnectFailReason right after the request.
 * Every helper turns a nonzero ConnectFailReason into a WebException through the same
 * code-to-status table. The GET and DELETE helpers let that exception reach the caller, while the
 * POST and PUT helpers catch and log any exception and return an empty or null body instead.
 */
using System;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Threading;
using System.Timers;

namespace UCommon.Base
{
    /// <summary>
    /// Base Class for any access controller that we decide to use a HTTP web service interface
    /// </summary>
    public abstract class UBaseWebAccessController : UBaseAccessController
    {
        /// <summary>
        /// _username and _password back Username and AdminPassword. Because those properties are
        /// virtual, a subclass override may supply credentials from elsewhere, and the fresh-client
        /// helpers read the properties, not these fields.
        /// </summary>
        protected String _username = String.Empty;

        protected String _password = String.Empty;

        public virtual String Username
        {
            get { return _username; }
            set { _username = value; }
        }

        /// <summary>
        /// Reads and writes _password; this is the value handed to the client as its digest
        /// password.
        /// </summary>
        public virtual String AdminPassword
        {
            get { return _password; }
            set { _password = value; }
        }

        /// <summary>
        /// Sends one GET on a fresh client and returns the body text, with the HTTP status code in
        /// status. Only connect-level failures throw; a completed request with an error status such
        /// as 404 returns normally, so the caller must check status.
        /// </summary>
        protected virtual String ChilkatHttpGet(string callerName, string url, int timeout, int readTimeout, out int status)
        {
            // declare the return value
            String returnValue = String.Empty;

            //  send a message to the controller
            Chilkat.Http chilHttp = new Chilkat.Http();

            // set the credentials
            chilHttp.Login = this.Username;
            // Credentials are read through the virtual properties, so a subclass override decides
            // what is sent.
            chilHttp.Password = this.AdminPassword;
            // DigestAuth makes the client answer a digest challenge with Login and Password, so
            // both must be set before QuickGetStr runs.
            chilHttp.DigestAuth = true;

            // set the connect and read timeouts
            chilHttp.ConnectTimeout = timeout;
            chilHttp.ReadTimeout = readTimeout;

            // actually send the message
            returnValue = chilHttp.QuickGetStr(url);

            // get the status code for the out param
            status = chilHttp.LastStatus;

            // look for any errors
            if (chilHttp.ConnectFailReason != 0)
            {
                // oEx collects the mapped exception so that a single throw follows the switch.
                WebException oEx = null;

                // Maps the client's numeric failure reason to a WebException whose message and
                // WebExceptionStatus follow the table below; for example, reason 6 becomes
                // WebExceptionStatus.Timeout, and reason 3 becomes NameResolutionFailure, the same
                // status as reason 2.
                switch (chilHttp.ConnectFailReason)
                {
                    case 2:
                        oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 3:
                        oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 4:
                        oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                        break;

                    case 5:
                        oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                        break;

                    case 6:
                        oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                        break;

                    case 7:
                        oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                        break;

                    // A proxy authentication failure is reported as TrustFailure, not as
                    // ConnectFailure.
                    case 50:
                        oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                        break;

                    case 100:
                        oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                        break;

                    // Fourteen TLS reasons share one ProtocolError branch and append the raw
                    // reason to the message, so reason 112 yields a message ending in ": 112"; 106
                    // and 107 have their own branches below.
                    case 101:
                    case 102:
                    case 103:
                    case 104:
                    case 105:
                    case 108:
                    case 109:
                    case 110:
                    case 111:
                    case 112:
                    case 113:
                    case 114:
                    case 115:
                    case 116:
                        oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    case 106:
                        oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                        break;

                    case 107:
                        oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    // Any reason not listed, such as 1 or 8, still throws, as UnknownError with
                    // the number in the message, so no nonzero reason returns a body.
                    default:
                        oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                        break;
                }

                if (oEx != null)
                {
                    // No catch surrounds this, so the exception reaches whoever called
                    // ChilkatHttpGet.
                    throw oEx;
                }

            }

            // return the value
            return returnValue;
        }

        /// <summary>
        /// Posts json to url on a fresh client and returns the response body, or an empty string
        /// when the connect fails or any exception occurs, because the catch below logs every
        /// exception, including the WebException raised here. No status code is returned, so an
        /// empty string comes back both for an empty reply and for a failure.
        /// </summary>
        protected virtual String ChilkatHttpPostJson(string callerName, string url, string json, int timeout, int readTimeout)
        {
            // put the return into a string
            String returnValue = String.Empty;

            // The try also covers building the client, so a failure there is logged as well and
            // the empty default is returned.
            try
            {
                //  send a message to the controller
                Chilkat.Http chilHttp = new Chilkat.Http();

                // set the credentials
                chilHttp.Login = this.Username;
                chilHttp.Password = this.AdminPassword;
                // The same credential and digest setup as the GET helper, repeated because each
                // call creates its own client.
                chilHttp.DigestAuth = true;

                // set the connect and read timeouts
                chilHttp.ConnectTimeout = timeout;
                chilHttp.ReadTimeout = readTimeout;

                // send the message and handle the response
                Chilkat.HttpResponse oResp = chilHttp.PostJson(url, json);

                // look for any errors
                if (chilHttp.ConnectFailReason != 0)
                {
                    WebException oEx = null;

                    // The same reason-to-status table as the GET helpers, but here the thrown
                    // exception is caught a few lines below, so it ends up only in the log.
                    switch (chilHttp.ConnectFailReason)
                    {
                        case 2:
                            oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                            break;

                        case 3:
                            oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                            break;

                        case 4:
                            oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                            break;

                        case 5:
                            oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                            break;

                        case 6:
                            oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                            break;

                        case 7:
                            oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                            break;

                        case 50:
                            oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                            break;

                        case 100:
                            oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                            break;

                        case 101:
                        case 102:
                        case 103:
                        case 104:
                        case 105:
                        case 108:
                        case 109:
                        case 110:
                        case 111:
                        case 112:
                        case 113:
                        case 114:
                        case 115:
                        case 116:
                            oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                            break;

                        case 106:
                            oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                            break;

                        case 107:
                            oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                            break;

                        default:
                            oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                            break;
                    }
                    if (oEx != null)
                    {
                        throw oEx;
                    }
                }
                else if (oResp != null)
                {
                    // The body is read only when the connect succeeded and a response object came
                    // back; a null response leaves the empty-string default.
                    returnValue = oResp.BodyStr;
                }
            }
            catch (Exception ex)
            {
                // CCR-19108 catch errors from disconnected controllers
                Logger.Error(ex);
            }

            // Reached both on success and after a logged exception, so the result alone does not
            // say which happened.
            return returnValue;
        }

        /// <summary>
        /// Reuses a caller-owned client. No credentials, timeouts or Accept header are set here, so
        /// whatever the caller configured applies to this request, including values left on the
        /// same object by earlier calls.
        /// </summary>
        protected virtual String ChilkatHttpGet(Chilkat.Http chilHttp, string url, out int status)
        {
            // declare the return value
            String returnValue = String.Empty;

            // actually send the message
            returnValue = chilHttp.QuickGetStr(url);

            // get the status code for the out param
            status = chilHttp.LastStatus;

            // look for any errors
            if (chilHttp.ConnectFailReason != 0)
            {
                WebException oEx = null;

                // A nonzero ConnectFailReason on the shared client throws the mapped WebException
                // to the caller; for example, reason 50 becomes TrustFailure with the proxy
                // authentication message.
                switch (chilHttp.ConnectFailReason)
                {
                    case 2:
                        oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 3:
                        oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 4:
                        oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                        break;

                    case 5:
                        oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                        break;

                    case 6:
                        oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                        break;

                    case 7:
                        oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                        break;

                    case 50:
                        oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                        break;

                    case 100:
                        oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                        break;

                    // For example, reason 101 and reason 116 give the same status and text,
                    // differing only in the number appended to the message.
                    case 101:
                    case 102:
                    case 103:
                    case 104:
                    case 105:
                    case 108:
                    case 109:
                    case 110:
                    case 111:
                    case 112:
                    case 113:
                    case 114:
                    case 115:
                    case 116:
                        oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    case 106:
                        oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                        break;

                    case 107:
                        oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    default:
                        oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                        break;
                }

                if (oEx != null)
                {
                    throw oEx;
                }
            }

            // return the value
            return returnValue;
        }

        /// <summary>
        /// GET on a caller-owned client that asks for contentType. It throws the mapped
        /// WebException on connect failure; otherwise it returns the body with the status code in
        /// status, even for error statuses.
        /// </summary>
        protected virtual String ChilkatHttpGet(Chilkat.Http chilHttp, string url, string contentType, out int status)
        {
            // declare the return value
            String returnValue = String.Empty;

            // Accept is a property of the shared client, so it stays set after this call returns,
            // and later requests through the same object send the same Accept value unless it is
            // changed.
            chilHttp.Accept = contentType;

            // actually send the message
            returnValue = chilHttp.QuickGetStr(url);

            // get the status code for the out param
            status = chilHttp.LastStatus;

            // look for any errors
            if (chilHttp.ConnectFailReason != 0)
            {
                WebException oEx = null;

                // Reason 7 becomes ConnectFailure and reason 4 becomes RequestCanceled; 106 and
                // 107 are the only TLS reasons with text of their own.
                switch (chilHttp.ConnectFailReason)
                {
                    case 2:
                        oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 3:
                        oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 4:
                        oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                        break;

                    case 5:
                        oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                        break;

                    case 6:
                        oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                        break;

                    case 7:
                        oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                        break;

                    case 50:
                        oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                        break;

                    case 100:
                        oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                        break;

                    case 101:
                    case 102:
                    case 103:
                    case 104:
                    case 105:
                    case 108:
                    case 109:
                    case 110:
                    case 111:
                    case 112:
                    case 113:
                    case 114:
                    case 115:
                    case 116:
                        oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    case 106:
                        oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                        break;

                    case 107:
                        oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    default:
                        oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                        break;
                }

                if (oEx != null)
                {
                    throw oEx;
                }
            }

            // return the value
            return returnValue;
        }

        /// <summary>
        /// Sends a DELETE through the caller's client and returns the response body text. Like the
        /// GET overloads it has no catch, so connect failures reach the caller as WebException, and
        /// HTTP error statuses come back only through status.
        /// </summary>
        protected virtual String ChilkatHttpDelete(Chilkat.Http chilHttp, string url, string contentType, out int status)
        {
            // declare the return value
            String returnValue = String.Empty;

            // Accept is set before QuickDeleteStr so the request carries it, and it remains on the
            // client afterwards.
            chilHttp.Accept = contentType;

            // actually send the message
            returnValue = chilHttp.QuickDeleteStr(url);

            // get the status code for the out param
            status = chilHttp.LastStatus;

            // look for any errors
            if (chilHttp.ConnectFailReason != 0)
            {
                WebException oEx = null;

                // Reason 5 maps to SendFailure and reason 100 to SecureChannelFailure, distinct
                // from the ProtocolError used for the other TLS reasons.
                switch (chilHttp.ConnectFailReason)
                {
                    case 2:
                        oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 3:
                        oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                        break;

                    case 4:
                        oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                        break;

                    case 5:
                        oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                        break;

                    case 6:
                        oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                        break;

                    case 7:
                        oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                        break;

                    case 50:
                        oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                        break;

                    case 100:
                        oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                        break;

                    case 101:
                    case 102:
                    case 103:
                    case 104:
                    case 105:
                    case 108:
                    case 109:
                    case 110:
                    case 111:
                    case 112:
                    case 113:
                    case 114:
                    case 115:
                    case 116:
                        oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    case 106:
                        oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                        break;

                    case 107:
                        oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                        break;

                    default:
                        oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                        break;
                }

                if (oEx != null)
                {
                    throw oEx;
                }
            }

            // return the value
            return returnValue;
        }

        /// <summary>
        /// Posts json with contentType through the caller's client. It returns the body, or null
        /// when the connect fails or anything throws, because the catch below logs every exception;
        /// the fresh-client overload returns an empty string instead.
        /// </summary>
        protected virtual String ChilkatHttpPostJson(Chilkat.Http chilHttp, string url, string contentType, string json, out int status)
        {
            // put the return into a string
            String returnValue = null;

            // status must be assigned before the try because the catch path returns normally; if
            // PostJson2 itself throws, status keeps the LastStatus left by the client's previous
            // request.
            status = chilHttp.LastStatus;
            // contentType serves both as the Accept header and as the content type passed to
            // PostJson2.
            chilHttp.Accept = contentType;

            try
            {
                // send the message and handle the response
                Chilkat.HttpResponse oResp = chilHttp.PostJson2(url, contentType, json);

                // get the status code for the out param
                status = chilHttp.LastStatus;

                // look for any errors
                if (chilHttp.ConnectFailReason != 0)
                {
                    WebException oEx = null;

                    // The mapped WebException is thrown only after status has been refreshed from
                    // this request, and it is then caught below, so a connect failure such as
                    // reason 6 gives the caller this request's status, a logged Timeout and a null
                    // body.
                    switch (chilHttp.ConnectFailReason)
                    {
                        case 2:
                            oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                            break;

                        case 3:
                            oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                            break;

                        case 4:
                            oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                            break;

                        case 5:
                            oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                            break;

                        case 6:
                            oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                            break;

                        case 7:
                            oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                            break;

                        case 50:
                            oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                            break;

                        case 100:
                            oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                            break;

                        case 101:
                        case 102:
                        case 103:
                        case 104:
                        case 105:
                        case 108:
                        case 109:
                        case 110:
                        case 111:
                        case 112:
                        case 113:
                        case 114:
                        case 115:
                        case 116:
                            oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                            break;

                        case 106:
                            oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                            break;

                        case 107:
                            oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                            break;

                        default:
                            oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                            break;
                    }
                    if (oEx != null)
                    {
                        throw oEx;
                    }
                }
                else if (oResp != null)
                {
                    // The body is taken only when the connect succeeded and a response object
                    // exists; otherwise returnValue stays null.
                    returnValue = oResp.BodyStr;
                }
            }
            catch (Exception ex)
            {
                // CCR-19108 catch errors from disconnected controllers
                Logger.Error(ex);
            }

            return returnValue;
        }

        /// <summary>
        /// Sends data as a PUT through the caller's client and returns the response body text, or
        /// null on connect failure or any exception, which the catch below logs.
        /// </summary>
        protected virtual String ChilkatHttpPut(Chilkat.Http chilHttp, string url, string contentType, string data, out int status)
        {
            // put the return into a string
            String returnValue = null;

            // Assigned before the try for the same reason as in the POST overload: the catch
            // returns normally, so status needs a value even if PutText throws.
            status = chilHttp.LastStatus;
            // contentType serves both as the Accept header and as the request's content type, and
            // PutText sends the text with the utf-8 charset.
            chilHttp.Accept = contentType;

            try
            {
                // send the message and handle the response
                String respBody = chilHttp.PutText(url, data, "utf-8", contentType, false, false);

                // get the status code for the out param
                status = chilHttp.LastStatus;

                // look for any errors
                if (chilHttp.ConnectFailReason != 0)
                {
                    WebException oEx = null;

                    // The same table again; for example, reason 2 gives NameResolutionFailure with
                    // "DNS lookup failed", and the exception is caught and logged below rather
                    // than thrown to the caller.
                    switch (chilHttp.ConnectFailReason)
                    {
                        case 2:
                            oEx = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                            break;

                        case 3:
                            oEx = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                            break;

                        case 4:
                            oEx = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                            break;

                        case 5:
                            oEx = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                            break;

                        case 6:
                            oEx = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                            break;

                        case 7:
                            oEx = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                            break;

                        case 50:
                            oEx = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                            break;

                        case 100:
                            oEx = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
                            break;

                        case 101:
                        case 102:
                        case 103:
                        case 104:
                        case 105:
                        case 108:
                        case 109:
                        case 110:
                        case 111:
                        case 112:
                        case 113:
                        case 114:
                        case 115:
                        case 116:
                            oEx = new WebException(String.Format("Something wrong with the TLS setup. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                            break;

                        case 106:
                            oEx = new WebException(String.Format("Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.TrustFailure);
                            break;

                        case 107:
                            oEx = new WebException(String.Format("Unacceptable TLS protocol version. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.ProtocolError);
                            break;

                        default:
                            oEx = new WebException(String.Format("No clue what just happened. : {0}", chilHttp.ConnectFailReason), WebExceptionStatus.UnknownError);
                            break;
                    }
                    if (oEx != null)
                    {
                        throw oEx;
                    }
                }
                else if (respBody != null)
                {
                    // respBody is copied only when the connect succeeded and PutText returned
                    // text; otherwise null is returned.
                    returnValue = respBody;
                }
            }
            catch (Exception ex)
            {
                // CCR-19108 catch errors from disconnected controllers
                Logger.Error(ex);
            }

            return returnValue;
        }
    }
}
