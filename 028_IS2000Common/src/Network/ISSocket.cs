/*
 * Wraps one TCP connection, optionally over TLS through an SslStream, with queued asynchronous
 * writes and a continuous asynchronous read loop. Enqueue or EnqueueAscii adds a buffer to
 * _sendQueue, and PokeSendQueue writes the queue head. EndWrite removes that head only after the
 * write completes, then pokes again, so at most one write is in flight and bytes go out in queue
 * order. Each completed read is appended to the shared receive buffer before DataAvailable is
 * raised. Consumers copy it with ReceivedDataBuffer and drop what they have parsed with
 * RemoveFromBuffer. Connect and reconnect run through BeginConnect and EndConnect, which also
 * starts reading. Reconnect is throttled to one attempt per RECONNECT_INTERVAL, and failed reads
 * or writes raise DisconnectedEvent.
 */
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;


namespace IS2000Common.Network
{
    public class ISSocket : IDisposable
    {
        /// <summary>
        /// Seconds that must pass after the last connect attempt before Reconnect tries again.
        /// </summary>
        private static readonly int RECONNECT_INTERVAL = 10;
        /// <summary>
        /// Read target for the single outstanding read; BeginRead replaces it each time and EndRead
        /// copies from it.
        /// </summary>
        private byte[] _lastData;
        private Stopwatch _perfWatch = new Stopwatch();
        private AsyncCallback endWrite;
        private DateTime _lastSendTime = DateTime.MinValue;
        /// <summary>
        /// _sending means PokeSendQueue has claimed the head of the queue. _writePending means
        /// BeginWrite has issued a write whose callback is still due. Both are cleared together
        /// when a write ends or fails.
        /// </summary>
        private bool _sending;
        private bool _writePending;
        private Queue<byte[]> _sendQueue;
        private List<byte> _receiveBuffer;
        private SslStream _sslStream;
        private bool _reconnecting;
        /// <summary>
        /// Used by EndConnect when it builds the client SslStream, so it must be set before a
        /// connect completes. Null leaves the platform's default certificate validation in place.
        /// </summary>
        public RemoteCertificateValidationCallback CertCallback;

        // synchronization locks
        private object _writeLock = new object();
        private object _connectionLock = new object();
        private object _commandQueueLock = new object();
        private object _receiveBufferLock = new object();
        private DateTime _lastReconnectAttempt = DateTime.MinValue;

        public event ISSocketDataAvailableEventHandler DataAvailable;
        public event DisconnectedEventHandler DisconnectedEvent;
        public event ConnectedEventHandler ConnectedEvent;

        public string HostName { get; set; }
        public int Port { get; set; }
        public bool SSLEnabled { get; set; }
        public bool ProcessingData { get; set; }
        public object ProcessingDataLock { get; set; }

        public TcpClient Connection { get; set; }

        public string RemoteAddress
        {
            get
            {
                // Throws if Connection or its socket is missing or not connected, since
                // RemoteEndPoint is then unavailable.
                return ((IPEndPoint)Connection.Client.RemoteEndPoint).Address.ToString();
            }
        }

        public List<byte> ReceivedDataBuffer
        {
            get
            {
                // Returns a copy, so a caller can parse it while reads keep appending. Afterwards
                // the caller calls RemoveFromBuffer for the bytes consumed.
                return new List<byte>(_receiveBuffer);
            }
        }

        public DateTime LastSentTime
        {
            get
            {
                return _lastSendTime;
            }
        }

        public bool WriteQueue
        {
            get
            {
                // Also true while the head buffer is being written, because EndWrite removes it
                // only after the write completes.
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

                // TcpClient.Connected reflects the last I/O operation, so a silently dropped peer
                // still reads as connected until a read or write fails.
                return Connection.Connected;
            }
        }

        public bool ClearQueueOnDisconnect { get; set; }

        public ISSocket(string hostName, int port) : this()
        {
            HostName = hostName;
            Port = port;
            // This TcpClient constructor connects synchronously and throws SocketException on
            // failure. No read is started and ConnectedEvent is not raised, so the caller must
            // call BeginRead.
            Connection = new TcpClient(hostName, port);
        }

        public ISSocket()
        {
            HostName = string.Empty;
            Port = 0;
            SSLEnabled = false;
            endWrite = new AsyncCallback(EndWrite);
            _sendQueue = new Queue<byte[]>();
            _receiveBuffer = new List<byte>(8192);
            ProcessingData = false;
            ProcessingDataLock = new object();
            // Creates an unconnected client; BeginConnect or a caller that assigns Connection
            // supplies the real connection.
            Connection = new TcpClient();
        }

        public void Close()
        {
            try
            {
                // GetStream throws on a client that is not connected; that lands in the catch
                // below and is only logged.
                Connection.GetStream().Close();
                Connection.Close();
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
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
                // Tries to send at once; if a write is already in flight, EndWrite picks this
                // buffer up when it pokes again.
                PokeSendQueue();
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
        }

        public void EnqueueAscii(string data)
        {
            try
            {
                lock (_commandQueueLock)
                {
                    _sendQueue.Enqueue(System.Text.Encoding.ASCII.GetBytes(data));
                }
                PokeSendQueue();
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }

        }

        public void PokeSendQueue()
        {
            // _writeLock is taken before _commandQueueLock here. EndWrite takes the two locks one
            // at a time, never nested, so the order cannot deadlock.
            lock (_writeLock)
            {
                if (Connection != null && Connected && _sendQueue.Count > 0 && !_sending)
                {
                    try
                    {
                        byte[] commandToSend;

                        lock (_commandQueueLock)
                        {
                            // Peeks rather than dequeues, so a failed write leaves the buffer at
                            // the head for the next attempt.
                            commandToSend = _sendQueue.Peek();
                        }

                        _sending = true;
                        _lastSendTime = DateTime.Now;

                        if (commandToSend != null)
                        {
                            BeginWrite(commandToSend);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (!Connected)
                        {
                            if (DisconnectedEvent != null)
                            {
                                DisconnectedEvent(this);
                            }
                        }
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
                    }
                }
                // if we are sending in 5 seconds and no data has been sent we are not able to write so clear the sending flag 
                // and reset it 
                if (_sending && !_writePending && _lastSendTime.AddSeconds(5) < DateTime.Now)
                {
                    _sending = false;
                }
                // Runs on every poke while the socket reports disconnected, so handlers can be
                // called repeatedly and are called while _writeLock is held.
                if (!Connected)
                {
                    if (DisconnectedEvent != null)
                    {
                        DisconnectedEvent(this);
                    }
                }
            }
        }

        public void AuthenticateAsServer(X509Certificate serverCert, bool clientCertRequired, SslProtocols protocols, bool checkCertRevocation)
        {
            try
            {
                // leaveInnerStreamOpen is true, so disposing the SslStream does not close the TCP
                // stream. The handshake runs asynchronously and no read is started here.
                _sslStream = new SslStream(Connection.GetStream(), true);
                _sslStream.BeginAuthenticateAsServer(serverCert, clientCertRequired, protocols, checkCertRevocation, new AsyncCallback(EndAuthenticateServer), _sslStream);
            }
            catch (Exception ex)
            {
                if (_sslStream != null)
                {
                    _sslStream.Dispose();
                    _sslStream = null;
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }

        }

        public void Reconnect()
        {
            // Returns immediately while a reconnect is already in progress. Otherwise at most one
            // attempt runs per RECONNECT_INTERVAL. For example, after an attempt at time t, calls
            // before t + 10 s do nothing.
            if (_reconnecting)
            {
                return;
            }

            if (_lastReconnectAttempt.AddSeconds(RECONNECT_INTERVAL) < DateTime.Now)
            {
                lock (_connectionLock)
                {
                    try
                    {
                        _reconnecting = true;

                        // When ClearQueueOnDisconnect is false, queued buffers survive. They are
                        // sent by the next PokeSendQueue after the new connection is up;
                        // EndConnect itself does not poke.
                        if (ClearQueueOnDisconnect)
                        {
                            lock (_commandQueueLock)
                            {
                                _sendQueue.Clear();
                            }
                        }

                        if (Connection.Client != null)
                        {
                            if (Connection.Client.Connected)
                            {
                                Connection.Client.Disconnect(false);
                            }
                            // Closes the old socket before it is replaced, so its pending read or
                            // write callbacks fail and are logged instead of touching the new
                            // connection.
                            Connection.Client.Close();
                        }

                        // need to create a new instance of the client otherwise calling connect doesn't work
                        Connection = new TcpClient();
                        BeginConnect();
                    }
                    catch (Exception ex)
                    {
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
                        _reconnecting = false;
                    }
                }
            }
        }

        public void BeginConnect()
        {
            try
            {
                Connection.BeginConnect(HostName, Port, new AsyncCallback(EndConnect), Connection);
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
            finally
            {
                // Stamps the attempt time when the connect is issued and again in EndConnect when
                // it completes, so the throttle counts from both.
                _reconnecting = false;
                _lastReconnectAttempt = DateTime.Now;
            }
        }

        public void EndConnect(IAsyncResult ar)
        {
            try
            {
                TcpClient s = (TcpClient)ar.AsyncState;
                // Completes the connect on the client the attempt was started on, which arrives as
                // AsyncState.
                s.EndConnect(ar);

                if (SSLEnabled)
                {
                    _sslStream = new SslStream(Connection.GetStream(), true, CertCallback);
                    // The TLS handshake runs synchronously on the callback thread and checks the
                    // server name against HostName, unless CertCallback decides otherwise. Any
                    // failure here is only logged: no DisconnectedEvent is raised, so recovery
                    // depends on a later Reconnect.
                    _sslStream.AuthenticateAsClient(HostName);
                }
                if (Connected)
                {
                    // Starts the read loop before ConnectedEvent, so data arriving right away is
                    // not missed by handlers that start sending.
                    BeginRead();
                    if (ConnectedEvent != null)
                    {
                        ConnectedEvent(this);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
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
                // Set before the write is issued, so PokeSendQueue's 5-second reset does not clear
                // _sending while this write is outstanding.
                _writePending = true;
                // With TLS enabled only the SslStream is written; before it exists the write fails here
                // and the buffer waits for a later poke.
                if (SSLEnabled)
                {
                    // WriteAsync: under Mono SslStream's BeginWrite waits for the pending BeginRead
                    _sslStream.WriteAsync(dataToSend, 0, dataToSend.Length).ContinueWith(t => endWrite(t));
                }
                else
                {
                    // Passes the client as state, and EndWrite reads it back to finish the write.
                    // In the TLS branch, the completed Task itself reaches EndWrite as the
                    // IAsyncResult.
                    Connection.GetStream().BeginWrite(dataToSend, 0, dataToSend.Length, endWrite, Connection);
                }
            }
            catch (Exception ex)
            {
                // kill the flag here, no callback is going to happen
                lock (_writeLock)
                {
                    _writePending = false;
                    _sending = false;
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
        }

        public void BeginRead()
        {
            try
            {
                // Allocates a fresh 4096-byte buffer per read, so a read never overwrites bytes
                // that EndRead has not yet copied.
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
                // A read that cannot start is treated as a lost connection.
                if (DisconnectedEvent != null)
                {
                    DisconnectedEvent(this);
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
        }

        private void EndRead(IAsyncResult iar)
        {
            try
            {
                int dataRead = 0;

                if (SSLEnabled)
                {
                    dataRead = _sslStream.EndRead(iar);
                }
                else
                {
                    dataRead = Connection.GetStream().EndRead(iar);
                }

                // Zero bytes means the peer closed the connection. DisconnectedEvent is raised and
                // no further read is issued, which ends the read loop.
                if (dataRead > 0)
                {
                    byte[] packetRecieved = new byte[dataRead];
                    Array.Copy(_lastData, 0, packetRecieved, 0, dataRead);

                    AddToReceivedBuffer(packetRecieved);
                    // Raised after the bytes are appended, so handlers see them in
                    // ReceivedDataBuffer. The next read is issued only after handlers return, so
                    // slow handlers delay reading.
                    DataAvailable(this);
                }
                else if (DisconnectedEvent != null)
                {
                    DisconnectedEvent(this);
                }

                if (Connected && dataRead > 0)
                {
                    BeginRead();
                }
            }
            catch (Exception ex)
            {
                if (DisconnectedEvent != null)
                {
                    DisconnectedEvent(this);
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
        }

        private void EndWrite(IAsyncResult iar)
        {
            try
            {
                TcpClient client;

                if (SSLEnabled)
                {
                    client = (TcpClient)Connection;

                    if (SSLEnabled)
                    {
                        ((System.Threading.Tasks.Task)iar).GetAwaiter().GetResult();
                    }
                }
                else
                {
                    client = (TcpClient)iar.AsyncState;
                    client.GetStream().EndWrite(iar);
                }

                lock (_commandQueueLock)
                {
                    // Removes the buffer only now that it has been written. On an exception above
                    // it stays queued, and the poke in finally sends it again.
                    byte[] sentData = _sendQueue.Dequeue();
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.INFO, $"{DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss:fff")} - {HostName} - Sent Data - ", sentData);
                }
            }
            catch (Exception ex)
            {
                if (DisconnectedEvent != null)
                {
                    DisconnectedEvent(this);
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
            finally
            {
                lock (_writeLock)
                {
                    _writePending = false;
                    _sending = false;
                }
                // Chains the next queued buffer, so one Enqueue call can drain the whole queue.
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
                _sslStream.EndAuthenticateAsServer(result);
            }
            catch (Exception ex)
            {
                // On a failed handshake the stream is discarded but the TCP connection stays open.
                // Later TLS reads or writes then fail on the missing stream and raise
                // DisconnectedEvent.
                if (_sslStream != null)
                {
                    _sslStream.Dispose();
                    _sslStream = null;
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only closes Connection. Without a finalizer, nothing runs for disposing == false.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Connection.Close();
                _lastData = null;
            }
        }

        public void AuthenticateAsClient(RemoteCertificateValidationCallback certCallback)
        {
            try
            {
                // Only wraps the current stream with certCallback; no handshake is started here.
                // EndConnect is the path that both wraps the stream and authenticates.
                _sslStream = new SslStream(Connection.GetStream(), true, certCallback);                
            }
            catch (Exception ex)
            {
                if (_sslStream != null)
                {
                    _sslStream.Dispose();
                    _sslStream = null;
                }
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.ERROR, $"{HostName}:{Port} - {ex.StackTrace}");
            }
        }

        /// <summary>
        /// Same keep-alive setup as Controller.SetKeepAlive, applied to Connection.Client.
        /// Reconnect replaces Connection with a new TcpClient, so this must be called again after a
        /// reconnect.
        /// </summary>
        public void SetKeepAlive(uint timeBeforeFirstKeepAlive, uint interval)
        {
            unchecked
            {
                // setup the keep alive
                int keepAlive = 1;
                List<byte> vals = new List<byte>();
                foreach (byte b in BitConverter.GetBytes((uint)keepAlive))
                {
                    vals.Add(b);
                }

                // time before first keep alive
                foreach (byte b in BitConverter.GetBytes(timeBeforeFirstKeepAlive))
                {
                    vals.Add(b);
                }

                // time interval between keepalives
                foreach (byte b in BitConverter.GetBytes(interval))
                {
                    vals.Add(b);
                }
                byte[] outValues = BitConverter.GetBytes(0);
                Connection.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
                Connection.Client.IOControl(IOControlCode.KeepAliveValues, vals.ToArray(), outValues);
            }
        }        


        private void AddToReceivedBuffer(byte[] dataToAdd)
        {
            lock (_receiveBufferLock)
            {
                // Appends only at the end. Indices a reader measured on an earlier
                // ReceivedDataBuffer copy therefore stay valid for RemoveFromBuffer at the front.
                _receiveBuffer.AddRange(dataToAdd);
            }
        }

        public void RemoveFromBuffer(int start, int count)
        {
            lock (_receiveBufferLock)
            {
                // Throws ArgumentException if start plus count runs past the buffer.
                _receiveBuffer.RemoveRange(start, count);                
            }
        }
    }
}
