/*
 * Listens on ListenPort on all interfaces and turns each accepted TcpClient into a
 * MilestoneSocket, which is handed out through NewConnection. The accept loop re-arms itself in
 * each callback while ListenerRunning is true. When SSLEnabled is true, the server certificate is
 * loaded from CertificatePath on the first connection and reused. Stop clears the flag before
 * stopping the listener, so the final callback returns early.
 */
using System;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.Remoting.Messaging;
using System.Threading;
using NLog;

namespace DalleMex.Milestone
{
    internal class MilestoneTcpServer
    {
        #region members

        private X509Certificate _serverCertificate;
        private AsyncCallback onAcceptConnection;
        private TcpListener _listener;
        #endregion

        #region logger
        protected ILogger Logger
        {
            get { return LogManager.GetLogger("DraroNex." + GetType().FullName); }
        }
        #endregion

        #region Public Members

        public Thread ConnectionRunner;
        #endregion

        #region Public Properties

        public bool ListenerRunning { get; set; }
        public bool SSLEnabled { get; set; }
        public bool ClientCertificateRequired { get; set; }
        public bool CheckCertificateRevolcation { get; set; }
        public bool AllowSelfSignedCertificate { get; set; }
        public int ListenPort { get; set; }
        public string CertificatePath { get; set; }

        #endregion

        #region Events

        public event ISNewSocketEventHandler NewConnection;

        #endregion

        #region Constructors

        public MilestoneTcpServer()
        {
            // Defaults: port 5000, TLS off, no client certificate and no revocation check.
            ListenPort = 5000;
            AllowSelfSignedCertificate = true;
            CheckCertificateRevolcation = false;
            ClientCertificateRequired = false;
            ListenerRunning = false;
            SSLEnabled = false;
            _serverCertificate = null;
            onAcceptConnection = new AsyncCallback(AcceptConnectionCallback);
        }

        #endregion

        #region Public Methods

        public void Start()
        {
            // The flag makes repeated Start calls do nothing while the listener is running.
            if (!ListenerRunning)
            {
                Logger.Warn($"Listening for incoming connections on port {ListenPort}");

                IPEndPoint ipEndPoint = new IPEndPoint(IPAddress.Any, ListenPort);

                _listener = new TcpListener(ipEndPoint);

                _listener.Start();
                _listener.BeginAcceptTcpClient(onAcceptConnection,null);

                ListenerRunning = true;
            }
        }

        public void Stop()
        {
            if (!ListenerRunning)
            {
                return;
            }
            // The flag is cleared before the listener stops, so the pending accept callback that
            // fires on Stop returns instead of calling EndAcceptTcpClient on a stopped listener.
            ListenerRunning = false;
            _listener.Stop();
        }

        public void ListenerThread()
        {
        }

        #endregion

        #region Private Methods

        private void AcceptConnectionCallback(IAsyncResult iar)
        {
            if (!ListenerRunning)
            {
                return;
            }

            try
            {
                TcpClient client = _listener.EndAcceptTcpClient(iar);

                // The next accept is armed right away, so other clients can connect while this one
                // is being set up.
                _listener.BeginAcceptTcpClient(onAcceptConnection, null);


                MilestoneSocket socket = new MilestoneSocket();
                {
                    socket.Connection = client;
                    socket.SSLEnabled = this.SSLEnabled;
                };

                if (SSLEnabled)
                {
                    if (_serverCertificate == null)
                    {
                        // Loaded once, on the first TLS connection, and cached for later ones; a
                        // bad path throws here and the error is logged.
                        _serverCertificate = new X509Certificate2(CertificatePath);
                    }
                    // SslProtocols.None leaves the protocol choice to the operating system. The
                    // handshake is asynchronous, so NewConnection can run before it completes.
                    socket.AuthenticateAsServer(_serverCertificate, ClientCertificateRequired, 
                        SslProtocols.None, CheckCertificateRevolcation);
                }

                // No read is started here; reading is left to the event handlers.
                NewConnection(this, new ISNewSocketEventArgs() { socket = socket });
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void Dispose()
        {
            _listener.Stop();
            _listener = null;
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
