/*
 * TCP listener that wraps each accepted client in an ISSocket and hands it out through
 * NewConnection. Start loads the server certificate once when TLS is on, binds all interfaces on
 * ListenPort and issues the first accept. Each accept callback immediately issues the next one, so
 * the server keeps accepting until Stop clears ListenerRunning.
 */
using IS2000Common.Enums;
using System;
using System.Net;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;


namespace IS2000Common.Network
{
    public class ISNewSocketEventArgs : EventArgs
    {
        public ISSocket socket;
    }
    public class ISTcpServer : IDisposable
    {
        private X509Certificate _serverCertificate;
        private AsyncCallback onAcceptConnection;
        private TcpListener _listener;

        public event ISNewSocketEventHandler NewConnection;

        public bool ListenerRunning { get; set; }

        public bool SSLEnabled { get; set; }
        public bool ClientCertificateRequired { get; set; }
        public bool CheckCertificateRevolcation { get; set; }
        public bool AllowSelfSignedCertificate { get; set; }

        public int ListenPort { get; set; }
        public string CertificatePath { get; set; }

        public ISTcpServer()
        {
            // Defaults: port 5000, plain TCP, no client certificate and no revocation check.
            ListenPort = 5000;
            AllowSelfSignedCertificate = true;
            CheckCertificateRevolcation = false;
            ClientCertificateRequired = false;
            ListenerRunning = false;
            SSLEnabled = false;
            _serverCertificate = null;
            onAcceptConnection = new AsyncCallback(AcceptConnectionCallback);
        }

        public void Start()
        {
            if (!ListenerRunning)
            {
                // The server certificate (PFX) is loaded from CertificatePath for TLS listeners.
                if (SSLEnabled && _serverCertificate == null)
                {
                    // Loaded only on the first TLS start and reused by later starts.
                    _serverCertificate = new X509Certificate2(CertificatePath, string.Empty);
                }
                var endpoint = new IPEndPoint(IPAddress.Any, ListenPort);
                _listener = new TcpListener(endpoint);
                _listener.Start();
                // Issued before ListenerRunning is set, but the callback runs on another thread
                // and can see the flag still false. In that case it returns without accepting or
                // re-arming.
                _listener.BeginAcceptTcpClient(onAcceptConnection, null);
                ListenerRunning = true;
            }
        }

        public void Stop()
        {
            if (!ListenerRunning)
            {
                return;
            }
            // Cleared before the listener stops. The pending accept callback that Stop triggers
            // then returns at its first check instead of calling EndAcceptTcpClient on a stopped
            // listener.
            ListenerRunning = false;
            _listener.Stop();
        }

        private void AcceptConnectionCallback(IAsyncResult iar)
        {
            if (!ListenerRunning)
            {
                return;
            }

            try
            {
                TcpClient client;
                try
                {
                    client = _listener.EndAcceptTcpClient(iar);
                }
                finally
                {
                    // Re-arms in finally, so a failed accept, such as a client that reset during
                    // connect, does not stop the listener.
                    _listener.BeginAcceptTcpClient(onAcceptConnection, null);
                }
                // The default constructor's unconnected TcpClient is replaced by the accepted
                // client.
                ISSocket newSocket = new ISSocket
                {
                    Connection = client,
                    SSLEnabled = SSLEnabled
                };

                if (SSLEnabled)
                {
                    // The handshake runs asynchronously and only TLS 1.2 is offered. NewConnection
                    // fires without waiting for it and before any read has been started, so
                    // subscribers must call BeginRead themselves.
                    newSocket.AuthenticateAsServer(_serverCertificate, ClientCertificateRequired, SslProtocols.Tls12, CheckCertificateRevolcation);
                }

                NewConnection(this, new ISNewSocketEventArgs() { socket = newSocket });
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.ERROR, ex);
            }
        }

        public void Dispose()
        {
            // Stops the listener directly without clearing ListenerRunning.
            _listener.Stop();
            _listener = null;
            GC.SuppressFinalize(this);
        }
    }
}
