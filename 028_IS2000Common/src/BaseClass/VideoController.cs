/*
 * Base for video system drivers. A derived class builds its connection from a parameter dictionary
 * in CreateVMS, and callers queue commands under a lock for the driver's own ProcessQueues to
 * send. Two protected helpers serve HTTP-based drivers. One picks the local network adapter that
 * routes to the server. The other runs a digest-authenticated GET through Chilkat and turns
 * connection failures into a WebException. Events reach listeners through OnEventAvailable, and
 * ProcessingQueue is a lock-guarded flag that a driver can use to mark its queue as busy.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Net;
using System.Timers;
using IS2000Common.Network;
using IS2000Common.Enums;
using IS2000Common;

namespace IS2000Common.BaseClass
{
    public abstract class VideoController
    {
        #region Public Events

        public event ISEventHandler EventAvailable;

        #endregion

        #region Protected Members
        protected Socket _client;
        protected AsyncCallback _receivedCallback;
        /// <summary>
        /// This field and the SSL property are separate values; the constructor sets only the
        /// property.
        /// </summary>
        protected bool _SSL = false;

        protected object _commandListLock = new object();
        /// <summary>
        /// Guards only _processingQueue, through the ProcessingQueue property.
        /// </summary>
        protected object _syncLock = new object();

        protected bool _processingQueue = false;
        #endregion

        #region Constructor(s)

        /// <summary>
        /// CreateVMS is abstract and runs inside this base constructor, so the derived override
        /// executes before the derived constructor body; any field that body sets is still
        /// unassigned when CreateVMS reads it. Credentials and port are reset to empty and 0 first,
        /// so CreateVMS can overwrite them from the parameters.
        /// </summary>
        protected VideoController(uint controllerID, Dictionary<string, string> parameters)
        {
            ControllerID = controllerID;
            SSL = false;
            Username = String.Empty;
            Password = String.Empty;
            Port = 0;
            CreateVMS(parameters);
        }

        /// <summary>
        /// Does not call CreateVMS, so address, queue and controller id stay unset unless the
        /// derived class assigns them.
        /// </summary>
        protected VideoController()
        {
            Username = String.Empty;
            Password = String.Empty;
            Port = 0;
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Raise the EventAvailable event handler
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnEventAvailable(ISMessageArgs e)
        {
            // Copies the delegate to a local before the null check, so a listener removed on
            // another thread between the check and the call cannot leave a null to invoke.
            ISEventHandler handler = EventAvailable;
            if (handler != null)
                handler(this, e);
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// CommandQueue has no initializer in this class and must be assigned by the derived class.
        /// Any exception while enqueuing, including one from a null queue, is logged, and the
        /// command is lost without the caller being told.
        /// </summary>
        public void QueueCommand(ISCommand cmd)
        {
            try
            {
                // Queue<T> is not thread-safe, so code that dequeues from CommandQueue on another
                // thread has to hold this same lock.
                lock (_commandListLock)
                {
                    CommandQueue.Enqueue(cmd);
                    // The count is read after the enqueue, so it includes this command.
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Command Queued - " + Address + " - Command Count : " + CommandQueue.Count.ToString());
                }
            }
            catch(Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// The signature matches ServicePoint.BindIPEndPointDelegate, so a ServicePoint can use it
        /// to choose the local address for outgoing connections. The remoteEndPoint argument is not
        /// used; the lookup targets Address and Port.
        /// </summary>
        protected IPEndPoint BindIPEndpointCallback(ServicePoint servicePoint, IPEndPoint remoteEndPoint, int retryCount)
        {
            try
            {
                using (Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                {
                    // A real TCP connection lets the OS pick the route, and LocalEndPoint then
                    // shows which local address it chose. This test connection is made on every
                    // call, because the result is not cached.
                    s.Connect(Address, (int)Port);
                    IPEndPoint stack_end_point = (IPEndPoint)s.LocalEndPoint;
                    s.Disconnect(false);

                    // Find the NIC (or local adapter) corresponding to the ip address on the network stack.
                    // Return a new IPEndPoint with the adapter's information. 
                    foreach (System.Net.NetworkInformation.NetworkInterface n in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
                    {
                        // Only adapters that are up are searched, and addresses are compared as
                        // strings.
                        if (n.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up)
                        {
                            foreach (System.Net.NetworkInformation.UnicastIPAddressInformation address in n.GetIPProperties().UnicastAddresses)
                            {
                                if (address.Address.ToString() == stack_end_point.Address.ToString())
                                {
                                    // Port 0 leaves the choice of local port to the OS and pins
                                    // only the adapter address.
                                    return new IPEndPoint(address.Address, 0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex); ;
            }
            // Null is returned after any logged error, and also when no up adapter owns the local
            // address the test connection used.
            return null;
        }

        protected string ChilKatHttp(string callerName, string url, int timeout, int readTimeout)
        {
            string response = String.Empty;

            // A new Chilkat.Http object is made per call, so no login or connection settings carry
            // over between calls.
            Chilkat.Http http = new Chilkat.Http();
            http.Login = Username;
            http.Password = Password;
            http.DigestAuth = true;
            http.ConnectTimeout = timeout;

            http.ReadTimeout = readTimeout;

            response = http.QuickGetStr(url);

            // Only a nonzero ConnectFailReason leads to an exception; otherwise the string from
            // QuickGetStr goes back unchanged.
            if (http.ConnectFailReason != 0)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO2, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - " + Address + " - ChilKatHttp() - Fail Reason" + http.ConnectFailReason.ToString());

                // If there's any issue with the HTTP Request, respond to the caller with the fail reason as an exception.
                System.Net.WebException ex = null;
                // Each fail reason maps to a WebException status: 6 becomes Timeout, 7
                // ConnectFailure and 106 TrustFailure. Reasons 101–105 and 108–116 all share
                // ProtocolError, with the code in the message. An unlisted value such as 1 falls
                // through to UnknownError.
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

        #endregion

        #region Protected Abstract Methods

        protected abstract void CreateVMS(Dictionary<string, string> parameters);

        #endregion

        #region Public Abstract Methods

        public abstract void Connect();

        public abstract void Disconnect();

        public abstract bool NeedsProcessQueue();

        public abstract void ProcessQueues();

        public abstract void GetCameraList();
        #endregion

        #region Protected Generic Methods

        protected abstract void ControllerOnlineMessage();

        protected abstract void ControllerOfflineMessage();

        #endregion

        #region Public Members

        /// <summary>
        /// Never set in this class, so it is null until a derived class assigns it; both network
        /// helpers connect to it.
        /// </summary>
        public string Address { get; protected set; }
        public uint ControllerID { get; protected set; }
        /// <summary>
        /// Each get and set takes _syncLock on its own, so a read followed by a set is two steps; a
        /// check-then-set that must not interleave with another thread needs its own lock around
        /// both.
        /// </summary>
        public bool ProcessingQueue
        {
            get
            {
                lock (_syncLock)
                {
                    return _processingQueue;
                }
            }
            set
            {
                lock (_syncLock)
                {
                    _processingQueue = value;
                }
            }
        }


        /// <summary>
        /// Starts null; the derived class creates and owns the queue.
        /// </summary>
        protected Queue<ISCommand> CommandQueue { get; set; }
        protected string Username { get; set; }
        protected string Password { get; set; }
        protected uint Port { get; set; }
        protected bool SSL { get; set; }
        protected DateTime LastHeartbeatRequest { get; set; }
        protected bool DateRequested { get; set; }
        protected bool Connected { get; set; }
        protected bool ReadyForCommands { get; set; }

        #endregion
    }
    
}
