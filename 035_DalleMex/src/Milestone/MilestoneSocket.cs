/*
 * Wraps a TcpClient, optionally through an SslStream, and provides queued writes and continuous
 * reads. Outgoing buffers go into a FIFO: Enqueue calls PokeSendQueue, which starts one BeginWrite
 * for the head; EndWrite dequeues that head and pokes again, so only one write is in flight at a
 * time. Reads run in a chain: BeginRead fills a 4096-byte buffer, and EndRead appends the bytes to
 * the receive buffer, raises DataAvailable and starts the next read. Consumers copy the buffer
 * through ReceivedDataBuffer and drop handled bytes with RemoveFromBuffer. Sockets come from a
 * listener (AuthenticateAsServer) or are dialled through BeginConnect/Reconnect. Separate locks
 * guard the write flag, the send queue, reconnect state and the receive buffer.
 */
using NLog;
using System;
using System.Collections.Generic;
using DalleMex.Milestone;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Diagnostics;

namespace DalleMex.Milestone
{
    public class MilestoneSocket : IDisposable
    {
        #region Members

        /// <summary>
        /// Target of the pending read. BeginRead allocates a new array each time, and EndRead
        /// copies only the first readCount bytes out of it.
        /// </summary>
        private byte[] _lastData;
        /// <summary>
        /// One delegate, created in the constructor, is reused for every asynchronous write.
        /// </summary>
        private AsyncCallback endWrite;
        /// <summary>
        /// True while a write is in flight. It gates PokeSendQueue so at most one BeginWrite runs;
        /// it is cleared by EndWrite, by a failed BeginWrite or after 5 seconds without completion.
        /// </summary>
        private bool _sending;
        /// <summary>
        /// The head of the queue stays queued until its own write completes, so a failed write
        /// leaves it in place to be sent again.
        /// </summary>
        private Queue<byte[]> _sendQueue;
        /// <summary>
        /// Collects every byte read and grows until consumers call RemoveFromBuffer.
        /// </summary>
        private List<byte> _receiveBuffer;
        /// <summary>
        /// Used for reads and writes only when SSLEnabled is true.
        /// </summary>
        private SslStream _sslStream;
        private bool _reconnecting;
        public RemoteCertificateValidationCallback CertCallback;
        Stopwatch _perfWatch = new Stopwatch();
        /// <summary>
        /// Minimum number of seconds between two Reconnect attempts.
        /// </summary>
        static readonly int RECONNECT_INTERVAL = 10; // seconds
        /// <summary>
        /// Set when a write starts; PokeSendQueue compares it against 5 seconds to decide that an
        /// unfinished write is stale.
        /// </summary>
        DateTime _lastSendTime = DateTime.MinValue;
        object _writeLock = new object();
        object _connectionLock = new object();
        object _commandQueueLock = new object();
        object _receiveBufferLock = new object();

        #endregion

        #region Logger

        protected ILogger Logger
        {
            // A logger is fetched from LogManager on each access, not cached.
            get { return LogManager.GetLogger("DraroNex." + GetType().FullName); }
        }

        #endregion

        #region Public Properties

        public string HostName { get; set; }

        public int Port { get; set; }

        public bool SSLEnabled { get; set; }

        public bool ProcessingData { get; set; }

        public object ProcessingDataLock { get; set; }

        public TcpClient Connection { get; set; }

        public string RemoteAddress { get { return ((System.Net.IPEndPoint)Connection.Client.RemoteEndPoint).Address.ToString(); } }

        /// <summary>
        /// Returns a copy, so changing the list does not affect the socket; consumed bytes must be
        /// removed with RemoveFromBuffer.
        /// </summary>
        public List<byte> ReceivedDataBuffer { get { return new List<byte>(_receiveBuffer); } }


        public DateTime LastSentTime { get { return _lastSendTime; } }

        public bool WriteQueue
        {
            get
            {
                return _sendQueue.Count > 0;
            }
        }
        public bool Connected
        {
            get
            {
                if (Connection == null)
                {
                    return false;
                }
                else
                {
                    // TcpClient.Connected reflects the state as of the last I/O operation, so a
                    // dropped peer may only show up after a read or write fails.
                    return Connection.Connected;
                }
            }
        }
        /// <summary>
        /// When true, Reconnect discards all queued, unsent buffers before dialling again.
        /// </summary>
        public bool ClearQueueOnDisconnect { get; set; }

        #endregion

        #region Events

        public event ISSocketDataAvailableEventHandler DataAvailable;
        public event DisconnectedEventHandler DisconnectedEvent;
        public event ConnectedEventHandler ConnectedEvent;

        #endregion

        #region Constructor(s)

        public MilestoneSocket(string hostName, int port) : this()
        {
            this.HostName = hostName;
            this.Port = port;
            // TcpClient(host, port) connects synchronously and throws on failure. No read is
            // started and ConnectedEvent is not raised here, so the caller must call BeginRead.
            this.Connection = new TcpClient(hostName, port);
        }

        public MilestoneSocket()
        {
            this.HostName = string.Empty;
            this.Port = 0;
            this.SSLEnabled = false;
            endWrite = new AsyncCallback(EndWrite);
            this._sendQueue = new Queue<byte[]>();
            this._receiveBuffer = new List<byte>(8192);
            ProcessingData = false;
            ProcessingDataLock = new object();
            // An unconnected client; the listener replaces it with the accepted one, and
            // BeginConnect can connect it.
            this.Connection = new TcpClient();

        }

        #endregion

        #region Public Methods

        public void Close()
        {
            try
            {
                // GetStream throws when the client is not connected; that exception is logged and
                // Connection.Close is then skipped.
                Connection.GetStream().Close();
                Connection.Close();
            }
            catch (Exception ex)
            {
                Logger.Error($"{this.HostName}:{this.Port} - {ex.StackTrace}");
            }

        }

        public void Enqueue(byte[] data)
        {
            try
            {
                lock (_commandQueueLock)
                {
                    _sendQueue.Enqueue(data);
                }
                // If the socket is not connected yet, the data stays queued until a later
                // PokeSendQueue call finds it connected.
                PokeSendQueue();
            }
            catch (Exception e)
            {
                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
        }

        public void EnqueueAscii(string data)
        {
            try
            {
                lock (_commandQueueLock)
                {
                    // ASCII encoding replaces characters above 127 with '?'.
                    _sendQueue.Enqueue(System.Text.Encoding.ASCII.GetBytes(data));
                }
                PokeSendQueue();
            }
            catch (Exception e)
            {
                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
        }

        public void PokeSendQueue()
        {
            lock (_writeLock)
            {
                // Starts a write only if connected, something is queued and no write is in flight.
                // The head is peeked, not dequeued, so EndWrite can match it by reference.
                if (Connection != null && Connected && _sendQueue.Count > 0 && !_sending)
                {

                    try
                    {
                        byte[] dataToSend;
                        lock (_commandQueueLock)
                        {
                            dataToSend = _sendQueue.Peek();
                        }
                        _sending = true;
                        _lastSendTime = DateTime.Now;
                        if (dataToSend != null)
                        {
                            BeginWrite(dataToSend);
                        }
                    }
                    catch (Exception e)
                    {
                        if (!Connected && DisconnectedEvent != null)
                        {
                            DisconnectedEvent.Invoke(this);
                        }

                        Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");

                    }

                }
                // Stale-write recovery: if a write started at time T has not completed by T+5 s, a
                // poke after that clears the flag. Because this check runs after the send step,
                // the head is only written again on the next poke.
                if (_sending && (_lastSendTime.AddSeconds(5) < DateTime.Now))
                {
                    _sending = false;
                }
                // DisconnectedEvent is raised on every poke made while the socket is not
                // connected, not just once.
                if (!Connected && DisconnectedEvent != null)
                {
                    DisconnectedEvent.Invoke(this);
                }
            }
        }

        /// <summary>
        /// must be called on a connection from a TCP Listener and is destroyed upon connection end.
        /// </summary>
        /// <param name="serverCert"></param>
        /// <param name="clientCertRequired"></param>
        /// <param name="protocols"></param>
        /// <param name="checkCertRevocation"></param>
        public void AuthenticateAsServer(X509Certificate serverCert, bool clientCertRequired, SslProtocols protocols, bool checkCertRevocation)
        {
            try
            {
                // The true argument leaves the TCP stream open when the SslStream is disposed. The
                // handshake runs asynchronously and finishes in EndAuthenticateServer.
                this._sslStream = new SslStream(Connection.GetStream(), true);
                _sslStream.BeginAuthenticateAsServer(
                                serverCert,
                                clientCertRequired,
                                protocols,
                                checkCertRevocation, new AsyncCallback(EndAuthenticateServer),
                                _sslStream);
            }
            catch (Exception e)
            {
                // A failed start discards the half-made SslStream so that no later call uses it.
                if (_sslStream != null)
                {
                    _sslStream.Dispose();
                    _sslStream = null;
                }

                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");

            }
        }

        public void Reconnect()
        {
            if (!_reconnecting)
            {
                // Throttle: after an attempt at time t, calls before t+10 s do nothing.
                // _lastReconnectAttempt is stamped both when the connect starts and when it
                // completes.
                if (_lastReconnectAttempt.AddSeconds(RECONNECT_INTERVAL) < DateTime.Now)
                {
                    lock (_connectionLock)
                    {
                        try
                        {
                            _reconnecting = true;

                            if (ClearQueueOnDisconnect)
                            {
                                lock (_commandQueueLock)
                                {
                                    _sendQueue.Clear();
                                }
                            }
                            // The old socket is shut down and closed before being replaced,
                            // because a TcpClient cannot be connected again once it has been
                            // closed.
                            if (Connection.Client != null)
                            {
                                if (Connection.Client.Connected)
                                {
                                    Connection.Client.Disconnect(false);
                                }

                                Connection.Client.Close();
                            }

                            Connection = new TcpClient();

                            BeginConnect();

                        }
                        catch (Exception ex)
                        {
                            Logger.Error($"{this.HostName}:{this.Port} - {ex.StackTrace}");

                            _reconnecting = false;
                        }


                    }
                }
            }
        }

        /// <summary>
        /// DateTime.MinValue makes the very first Reconnect pass the interval check.
        /// </summary>
        private DateTime _lastReconnectAttempt = DateTime.MinValue;
        public void BeginConnect()
        {
            try
            {
                Connection.BeginConnect(HostName, Port, new AsyncCallback(EndConnect), Connection);
            }
            catch (Exception e)
            {
                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
            finally
            {
                // _reconnecting is reset as soon as the asynchronous connect has been started, not
                // when it finishes; the time stamp is what spaces out attempts.
                _reconnecting = false;
                _lastReconnectAttempt = DateTime.Now;
            }
        }

        public void EndConnect(IAsyncResult ar)
        {
            try
            {
                // AsyncState is the TcpClient that BeginConnect was called on; EndConnect throws
                // if the connect failed, and that error is logged without raising
                // DisconnectedEvent.
                TcpClient t = (TcpClient)ar.AsyncState;
                t.EndConnect(ar);
                if (SSLEnabled)
                {
                    _sslStream = new SslStream(Connection.GetStream(), true, CertCallback);

                    // The client handshake is synchronous and uses HostName as the target name
                    // that is checked against the server certificate through CertCallback.
                    _sslStream.AuthenticateAsClient(this.HostName);
                }
                // Reading starts before ConnectedEvent is raised, so data can arrive while the
                // handlers are still running.
                if (Connected)
                {
                    BeginRead();
                    if (ConnectedEvent != null)
                    {
                        ConnectedEvent.Invoke(this);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
            finally
            {
                lock (_connectionLock)
                {
                    _reconnecting = false;
                    _lastReconnectAttempt = DateTime.Now;
                }
            }
        }

        private void BeginWrite(byte[] dataToSend)
        {
            try
            {
                if (SSLEnabled)
                {
                    // The state tuple carries the buffer so EndWrite can check by reference that
                    // it is still the queue head.
                    _sslStream.BeginWrite(dataToSend, 0, dataToSend.Length, endWrite, Tuple.Create(Connection, dataToSend));
                }
                else
                {
                    Connection.GetStream().BeginWrite(dataToSend, 0, dataToSend.Length, endWrite, Tuple.Create(Connection, dataToSend));
                }
            }
            catch (Exception e)
            {
                // This runs while PokeSendQueue already holds _writeLock; lock is re-entrant for
                // the same thread, so this does not deadlock. Clearing the flag lets the next poke
                // try the head again.
                lock (_writeLock)
                {
                    _sending = false;
                }

                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
        }

        public void BeginRead()
        {
            try
            {
                // Each read gets a fresh 4096-byte array, so a read never writes into an array
                // that EndRead is still copying from.
                _lastData = new byte[4096];
                if (SSLEnabled)
                {
                    _sslStream.BeginRead(_lastData, 0, _lastData.Length, new AsyncCallback(EndRead), _sslStream);
                }
                else
                {

                    Connection.GetStream().BeginRead(_lastData, 0, _lastData.Length, new AsyncCallback(EndRead), Connection);
                }
            }
            catch (Exception ex)
            {
                if (DisconnectedEvent != null)
                {
                    DisconnectedEvent.Invoke(this);
                }

                Logger.Error($"{this.HostName}:{this.Port} - {ex.StackTrace}");
            }
        }

        private void EndRead(IAsyncResult iar)
        {
            try
            {
                int readCount = 0;
                if (SSLEnabled)
                {
                    readCount = _sslStream.EndRead(iar);
                }
                else
                {
                    readCount = Connection.GetStream().EndRead(iar);
                }
                // A zero read means the peer closed; no data is raised and no further read is
                // started.
                if (readCount > 0)
                {
                    var data = new byte[readCount];
                    Array.Copy(_lastData, 0, data, 0, readCount);
                    // Bytes are added to the buffer before DataAvailable is raised, so handlers
                    // already see them; the next read starts only after the handlers return.
                    AddToReceivedBuffer(data);
                    DataAvailable(this);
                }
                if (readCount > 0 && Connected)
                {
                    BeginRead();
                }
            }
            catch (Exception ex)
            {
                // Any read failure, including a closed stream, is reported as a disconnect.
                if (DisconnectedEvent != null)
                {
                    DisconnectedEvent.Invoke(this);
                }

                Logger.Error($"{this.HostName}:{this.Port} - {ex.StackTrace}");
            }
        }

        private void EndWrite(IAsyncResult iar)
        {
            var state = (Tuple<TcpClient, byte[]>)iar.AsyncState;
            bool current = true;
            try
            {
                if (SSLEnabled)
                {
                    if (SSLEnabled)
                    {
                        _sslStream.EndWrite(iar);
                    }
                }
                else
                {
                    TcpClient c = state.Item1;
                    c.GetStream().EndWrite(iar);
                }
                lock (_commandQueueLock)
                {
                    // The head is dequeued only after a successful write of that same buffer,
                    // keeping queue order one buffer at a time.
                    current = _sendQueue.Count == 0 || ReferenceEquals(_sendQueue.Peek(), state.Item2);
                    // If Reconnect has cleared the queue and new data has been queued since, the
                    // head is a different buffer: nothing is dequeued and _sending stays set until
                    // the 5-second reset in PokeSendQueue.
                    if (_sendQueue.Count > 0 && current)
                    {
                        var dq = _sendQueue.Dequeue();
                        // The sent bytes are logged as UTF-8 text.
                        Logger.Info($"{this.HostName} -  Sent Data - {System.Text.Encoding.UTF8.GetString(dq)}");
                    }
                }

            }
            catch (Exception ex)
            {
                // A failed write leaves current true and the head queued, so the flag is cleared
                // below and the same buffer is written again on the next poke.
                if (DisconnectedEvent != null)
                {
                    DisconnectedEvent.Invoke(this);
                }

                Logger.Error($"{this.HostName}:{this.Port} - {ex.StackTrace}");
            }
            finally
            {
                if (current)
                {
                    lock (_writeLock)
                    {
                        _sending = false;
                    }
                }
                // Keeps the queue draining: every completed write starts the next one.
                if (_sendQueue.Count > 0)
                {
                    PokeSendQueue();
                }
            }
        }
        private void EndAuthenticateServer(IAsyncResult result)
        {
            try
            {
                // A failed server handshake disposes the stream; this socket does not raise any
                // event for it.
                _sslStream.EndAuthenticateAsServer(result);
            }
            catch (Exception e)
            {
                if (_sslStream != null)
                {
                    _sslStream.Dispose();
                    _sslStream = null;
                }

                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Only the TcpClient is closed here.
                this.Connection.Close();
                _lastData = null;
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// must be called on a connection from a TCP Listener and is destroyed upon connection end.
        /// </summary>
        /// <param name="certCallback"></param>
        public void AuthenticateAsClient(RemoteCertificateValidationCallback certCallback)
        {
            try
            {
                // Only wraps the stream with the validation callback; no handshake runs here,
                // unlike EndConnect, which also calls AuthenticateAsClient.
                this._sslStream = new SslStream(Connection.GetStream(), true, certCallback);
            }
            catch (Exception e)
            {
                if (_sslStream != null)
                {
                    _sslStream.Dispose();
                    _sslStream = null;
                }

                Logger.Error($"{this.HostName}:{this.Port} - {e.StackTrace}");
            }
        }

        public void SetKeepAlive(uint timeBeforeFirstKeepAlive, uint interval)
        {

            // Builds the 12-byte Windows keep-alive structure: on/off flag, idle time before the
            // first probe and probe interval, each 4 bytes in machine byte order, with the times
            // in milliseconds.
            int kaEnabled = 1;
            List<byte> bytes = new List<byte>();
            foreach (byte b in BitConverter.GetBytes(kaEnabled))
            {
                bytes.Add(b);
            }

            foreach (byte b in BitConverter.GetBytes(timeBeforeFirstKeepAlive))
            {
                bytes.Add(b);
            }

            foreach (byte b in BitConverter.GetBytes(interval))
            {
                bytes.Add(b);
            }

            // Four-byte output buffer required by IOControl; its contents are not read.
            byte[] dwordUnusedValue = BitConverter.GetBytes((int)0);
            //For Socket Options
            Connection.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
            //For IOControl
            Connection.Client.IOControl(IOControlCode.KeepAliveValues, bytes.ToArray(), dwordUnusedValue);
        }

        #endregion

        #region Private Methods

        private void AddToReceivedBuffer(byte[] dataToAdd)
        {
            lock (_receiveBufferLock)
            {
                _receiveBuffer.AddRange(dataToAdd);
            }
        }

        /// <summary>
        /// List.RemoveRange throws if start and count reach past the buffer. For example, after
        /// handling a 10-byte message taken from the copy, call RemoveFromBuffer(0, 10).
        /// </summary>
        public void RemoveFromBuffer(int start, int count)
        {
            lock (_receiveBufferLock)
            {
                _receiveBuffer.RemoveRange(start, count);
            }
        }
        #endregion
    }
}
