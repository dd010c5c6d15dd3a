/*
 * Base for controllers reached over HTTP. It keeps a normal and a priority command queue, each
 * with its own lock object and its own lock-guarded busy flag, so the two can be worked
 * independently. BindIPEndpointCallback finds and caches the local adapter address that routes to
 * the controller, for use as a ServicePoint binding callback. ChilKatHttp sends a
 * digest-authenticated GET and converts connection failures into a WebException. Address and
 * ControllerID can be set only by derived classes.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using IS2000Common.Enums;

namespace IS2000Common.BaseClass
{
    public abstract class WebController
    {
        public string Address { get; protected set; }
        /// <summary>
        /// Backed by _port, which defaults to 80. Setting it after _endpoint is cached does not
        /// redo the adapter lookup.
        /// </summary>
        public int Port { get { return _port; } set { _port = value; } }
        /// <summary>
        /// Public setters with protected getters: outside code can supply credentials, but only
        /// this class and derived classes can read them; ChilKatHttp reads both for the digest
        /// login.
        /// </summary>
        public virtual string Username { protected get; set; }
        public virtual string Password { protected get; set; }
        protected uint ControllerID { get; set; }

        protected bool _validController;

        #region Thread Protection Members

        protected object _responseQueueLock = new object();
        /// <summary>
        /// Each busy flag has its own lock, so setting one never waits on the other.
        /// </summary>
        protected object _processQueueLockObject = new object();
        protected object _processPriorityQueueLockObject = new object();

        #endregion

        #region Locking Queues
        /// <summary>
        /// Queue&lt;T&gt; is not thread-safe, so code touching the normal or the priority queue
        /// from more than one thread must hold a lock for every enqueue and dequeue; these two
        /// objects are provided for that.
        /// </summary>
        protected object _commandListLock = new object();
        protected object _priorityCommandQueueLock = new object();

        #endregion

        private bool _processingQueue;
        private bool _processingPriorityQueue;

        // TCP port number that the web client pump uses to send commands
        protected int _port = 80;
        /// <summary>
        /// Cache for the local binding found by BindIPEndpointCallback. Once it is set, later calls
        /// return it without a new test connection, and nothing in this class clears it.
        /// </summary>
        protected IPEndPoint _endpoint;

        // Controller Normal Command Queue
        protected Queue<ISCommand> _commandQueue = new Queue<ISCommand>();

        // Controller Priority Command Queue
        protected Queue<ISCommand> _priorityCommandQueue = new Queue<ISCommand>();

        /// <summary>
        /// Each get and set locks alone, the same as ProcessingPriorityQueue, so a check-then-set
        /// needs an outer lock to be atomic.
        /// </summary>
        public bool ProcessingQueue
        {
            get
            {
                lock (_processQueueLockObject)
                {
                    return _processingQueue;
                }
            }
            set
            {
                lock (_processQueueLockObject)
                {
                    _processingQueue = value;
                }
            }
        }
        public bool ProcessingPriorityQueue
        {
            get
            {
                lock (_processPriorityQueueLockObject)
                {
                    return _processingPriorityQueue;
                }
            }
            set
            {
                lock (_processPriorityQueueLockObject)
                {
                    _processingPriorityQueue = value;
                }
            }
        }

        /// <summary>
        /// Fits ServicePoint.BindIPEndPointDelegate. The remoteEndPoint and retryCount arguments
        /// are ignored, and the lookup targets Address and _port.
        /// </summary>
        protected IPEndPoint BindIPEndpointCallback(ServicePoint servicePoint, IPEndPoint remoteEndPoint, int retryCount)
        {
            try
            {
                if (_endpoint != null)
                {
                    return _endpoint;
                }

                using (Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                {
                    // A test TCP connection lets the OS choose the route; LocalEndPoint then holds
                    // the local address on that route, and the loop below looks for the up adapter
                    // that owns it.
                    s.Connect(Address, _port);
                    IPEndPoint stack_end_point = (IPEndPoint)s.LocalEndPoint;
                    s.Disconnect(false);
                    
                    // Find the NIC (or local adapter) corresponding to the ip address on the network stack.
                    // Return a new IPEndPoint with the adapter's information. 
                    foreach (System.Net.NetworkInformation.NetworkInterface n in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
                    {
                        if (n.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up)
                        {
                            foreach (System.Net.NetworkInformation.UnicastIPAddressInformation address in n.GetIPProperties().UnicastAddresses)
                            {
                                if (address.Address.ToString() == stack_end_point.Address.ToString())
                                {
                                    // Port 0 leaves the local port to the OS and pins only the
                                    // adapter address. Because the result is cached, a later
                                    // change of adapter or route is not picked up.
                                    _endpoint = new IPEndPoint(address.Address, 0);
                                    return _endpoint;
                                }
                            }
                        }
                    }
                }
            }
            catch (SocketException ex)
            {
                // Only network-down, reset, shutdown, timeout and not-ready errors are logged, at
                // INFO; any other socket error returns null without a log line. Errors that are
                // not socket errors are logged at ERROR.
                switch (ex.SocketErrorCode)
                {
                    case SocketError.NetworkDown:
                    case SocketError.NetworkReset:
                    case SocketError.Shutdown:
                    case SocketError.TimedOut:
                    case SocketError.SystemNotReady:
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, $"{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")} - Could not connect to socket : {Address}:{Port} ");
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex); ;
            }
            // Null also comes back when no up adapter owns the local address the test connection
            // used.
            return null;
        }

        protected string ChilKatHttp(string callerName, string url, int timeout, int readTimeout)
        {
            string response = String.Empty;

            // A new Chilkat.Http object is made per call, so nothing set on it carries over to the
            // next request.
            Chilkat.Http http = new Chilkat.Http();
            http.Login = Username;
            http.Password = Password;
            http.DigestAuth = true;
            http.ConnectTimeout = timeout;

            http.ReadTimeout = readTimeout;

            response = http.QuickGetStr(url);

            // An exception is thrown only when ConnectFailReason is nonzero; otherwise the string
            // from QuickGetStr is returned as it is.
            if (http.ConnectFailReason != 0)
            {
                // The reason code is logged at INFO2 with a timestamp and the address before the
                // exception is built.
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO2, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - ChilKatHttp() - Fail Reason" + http.ConnectFailReason.ToString());

                // If there's any issue with the HTTP Request, respond to the caller with the fail reason as an exception.
                System.Net.WebException ex = null;
                // For example, reason 3 gives NameResolutionFailure, 100 gives
                // SecureChannelFailure and 107 gives ProtocolError; any code not listed, such as
                // 1, becomes UnknownError with the code in the message.
                switch (http.ConnectFailReason)
                {
                    case 2:
                        ex = new WebException("DNS lookup failed", WebExceptionStatus.NameResolutionFailure);
                        break;
                    case 3:
                        ex = new WebException("DNS timeout", WebExceptionStatus.NameResolutionFailure);
                        break;
                    case 4:
                        ex = new WebException("Aborted by application.", WebExceptionStatus.RequestCanceled);
                        break;
                    case 5:
                        ex = new WebException("Internal failure.", WebExceptionStatus.SendFailure);
                        break;
                    case 6:
                        ex = new WebException("Connect Timed Out", WebExceptionStatus.Timeout);
                        break;
                    case 7:
                        ex = new WebException("Connect Rejected (or failed for some other reason)", WebExceptionStatus.ConnectFailure);
                        break;
                    case 50:
                        ex = new WebException("HTTP proxy authentication failure", WebExceptionStatus.TrustFailure);
                        break;
                    case 100:
                        ex = new WebException("TLS internal error.", WebExceptionStatus.SecureChannelFailure);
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
                        ex = new WebException($"Something wrong with the TLS setup. : {http.ConnectFailReason}", WebExceptionStatus.ProtocolError);
                        break;
                    case 106:
                        ex = new WebException($"Server certificate verify failed (the server certificate is expired or the cert's signature verification failed). : {http.ConnectFailReason}", WebExceptionStatus.TrustFailure);
                        break;
                    case 107:
                        ex = new WebException($"Unacceptable TLS protocol version. : {http.ConnectFailReason}", WebExceptionStatus.ProtocolError);
                        break;
                    default:
                        ex = new WebException($"No clue what just happened. : {http.ConnectFailReason}", WebExceptionStatus.UnknownError);
                        break;

                }
                if (ex != null) //should never happen, but just in case
                    throw ex;
            }

            return response;
        }

    }
}
