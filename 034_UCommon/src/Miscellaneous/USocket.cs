/*
 * Wraps a TcpClient, optionally with an SslStream over it, and adds an asynchronous send queue and
 * a locked receive buffer. Outgoing arrays are queued, and PokeSendQueue writes the head one at a
 * time, guarded by the _sending flag. EndWrite dequeues the head only after the write completes,
 * then pokes again, so sends stay ordered and a failed write is retried. Reading is a chain of
 * BeginRead and EndRead calls that appends each chunk to the buffer and raises DataAvailable;
 * consumers copy the buffer through ReceivedDataBuffer and trim it with RemoveFromBuffer.
 * Reconnect is throttled to one attempt per RECONNECT_INTERVAL seconds, and most failures are
 * logged and reported through DisconnectedEvent rather than thrown.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;

namespace UCommon.Miscellaneous
{
    public class USocket : IDisposable
    {
        public event EventHandler DataAvailable;
        public event EventHandler DisconnectedEvent;
        public event EventHandler ConnectedEvent;

        /// <summary>
        /// In seconds. The window is measured from when the last connect attempt finished, which
        /// EndConnect records in its finally block.
        /// </summary>
        static readonly int RECONNECT_INTERVAL = 10;
        protected NLog.ILogger Logger => NLog.LogManager.GetLogger("DraroNex." + this.GetType().FullName);
        public string HostName { get; set; }
        public int Port { get; set; }
        public bool SSLEnabled { get; set; }
        public bool ProcessingData { get; set; }
        public object ProcessingDataLock { get; set; }
        public TcpClient Connection { get; set; }

        /// <summary>
        /// Needs a connected socket, because an unconnected socket has no remote endpoint to cast.
        /// </summary>
        public string RemoteAddress => ((System.Net.IPEndPoint)Connection.Client.RemoteEndPoint).Address.ToString();
        /// <summary>
        /// Returns a new copy on every call, so editing it leaves the real buffer untouched; use
        /// RemoveFromBuffer to consume bytes.
        /// </summary>
        public List<byte> ReceivedDataBuffer => new List<byte>(_receiveBuffer);
        public DateTime LastSentTime => _lastSendTime;
        /// <summary>
        /// Also true while a write is in flight, because a buffer leaves the queue only in
        /// EndWrite.
        /// </summary>
        public bool WriteQueue => _sendQueue.Count > 0;
        public bool Connected { get => Connection == null ? false : Connection.Connected; }
        public bool ClearQueueOnDisconnect { get; set; }

        private byte[] _lastData;
		private System.AsyncCallback endWrite;
        private Stopwatch _perfWatch = new Stopwatch();
        private bool _sending = false; //Stays true as long as we have data to send to the socket
        private DateTime _lastSendTime = DateTime.MinValue;
        private ConcurrentQueue<byte[]> _sendQueue = null;
		private object _writeLock = new object();
        private object _connectionLock = new object();
        private object _commandQueueLock = new object();
        private object _receiveBufferLock = new object();
        private List<byte> _receiveBuffer = null;
        private SslStream _sslStream = null;
        private DateTime _lastReconnectAttempt = DateTime.MinValue;
        private bool _reconnecting = false;
        
        public RemoteCertificateValidationCallback CertCallback = null;
                
        /// <summary>
        /// Connects synchronously in the TcpClient constructor and throws if the host cannot be
        /// reached.
        /// </summary>
        public USocket(string hostName, int port) : this()
        {
            HostName = hostName;
            Port = port;
            Connection = new TcpClient(hostName, port);
        }

        /// <summary>
        /// Leaves an unconnected TcpClient; set HostName and Port, then call BeginConnect. The
        /// receive buffer starts with 8192 bytes of capacity.
        /// </summary>
        public USocket()
        {
            HostName = string.Empty;
            Port = 0;
            SSLEnabled = false;
            this.endWrite = new System.AsyncCallback(this.EndWrite);
            _sendQueue = new ConcurrentQueue<byte[]>();
            _receiveBuffer = new List<byte>(8192);
            this.ProcessingData = false;
            this.ProcessingDataLock = new object();
            Connection = new TcpClient();
        }

        public void Close() {
            try {
                Connection.GetStream().Close();
                Connection.Close();
            } catch (Exception ex){
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// EndWrite recognises the sent item by array reference, so the same array stays queued
        /// until its write completes. Errors are logged, not thrown.
        /// </summary>
        public void Enqueue(byte[] data) {
            try {
                lock (_commandQueueLock) {
                    _sendQueue.Enqueue(data);
                }

                PokeSendQueue();
            } catch (Exception ex) {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Encoding.ASCII turns any character outside 7-bit ASCII into '?'.
        /// </summary>
        public void EnqueueAscii(string data) {
            try {
                lock (_commandQueueLock) {
                    _sendQueue.Enqueue(System.Text.Encoding.ASCII.GetBytes(data));
                }
                PokeSendQueue();
            } catch (Exception ex) {
                Logger.Error(ex);
            }
        }
        //Moves to the next command to send in the queue
        public void PokeSendQueue() {
			// A write starts only when the socket is connected, the queue is non-empty and no
			// write is in flight. The head is peeked, not dequeued, so it stays first until
			// EndWrite confirms it was sent.
			lock (_writeLock)
            {
                if (Connection != null)
                        if (Connected && _sendQueue.Count > 0 && !_sending) {
                    try {
                        if (_sendQueue.TryPeek(out var dataToSend)) {
                            _sending = true;
                            _lastSendTime = DateTime.Now;
                            if (dataToSend != null)
                                BeginWrite(dataToSend);
                        }
                    } catch (Exception ex) {
                        if (!Connected && DisconnectedEvent != null)
                            DisconnectedEvent(this, null);
                        Logger.Error(ex);
                    }
                }

                // A write in flight for more than 5 seconds is treated as stuck and the flag is
                // cleared. For example, a write started at t and a poke at t+6s lets the next poke
                // send the same head again.
                if (_sending && _lastSendTime.AddSeconds(5) < DateTime.Now)
                    _sending = false;
                // Fires on every poke while disconnected, including the poke made by each Enqueue
                // call.
                if(!Connected && DisconnectedEvent != null)
                    DisconnectedEvent(this, null);


            }
        }

        /// <summary>
        /// The handshake runs asynchronously and finishes in EndAuthenticateServer. The inner
        /// network stream stays open if the SslStream is disposed, and a failure leaves _sslStream
        /// null.
        /// </summary>
        public void AuthenticateAsServer(X509Certificate serverCert, bool clientCertRequired, SslProtocols protocols, bool checkCertRevocation) {
            try {
                _sslStream = new SslStream(Connection.GetStream(), true);
                _sslStream.BeginAuthenticateAsServer(serverCert, clientCertRequired, protocols, checkCertRevocation, new AsyncCallback(EndAuthenticateServer), _sslStream);
            }
            catch(Exception ex) {
                if (_sslStream != null) {
                    _sslStream.Dispose();
                    _sslStream = null;
                }
                Logger.Error(ex);
            }
        }

        //begin socket reconnect 
        //Reconnect requires thread safe connecting
        public void Reconnect() {
            // Checked before taking the lock. A reconnect in progress or a finished attempt less
            // than RECONNECT_INTERVAL seconds ago makes the call return at once.
            if (_reconnecting || _lastReconnectAttempt.AddSeconds(RECONNECT_INTERVAL) >= DateTime.Now)
                return;
            lock (_connectionLock) {
                try {
                    _reconnecting = true;
                    // Dropping the queue discards every unsent buffer, including one that is
                    // mid-write.
                    if (ClearQueueOnDisconnect)
                        _sendQueue = new ConcurrentQueue<byte[]>();
                    if (Connection.Client != null) {
                        //Closing a connection doesnt allow reusing the socket
                        //Need to disconnect it and close it before we can connect again
                        if (Connection.Client.Connected)
                            Connection.Client.Disconnect(false);
                        Connection.Client.Close();
                    }
                    // _reconnecting stays true after this return until EndConnect's finally block
                    // clears it.
                    Connection = new TcpClient();
                    BeginConnect();
                    return;
                }
                catch (Exception ex) {
                    Logger.Error(ex);
                    _reconnecting = false;
                    return;
                }
            }
        }

        //Start connection to socket
        public void BeginConnect() {
            // Passes the client as state, so EndConnect completes on the client that started the
            // connect.
            Connection.BeginConnect(HostName, Port, new AsyncCallback(EndConnect), Connection);
        }

        //End connection
        public void EndConnect(IAsyncResult ar)
        {
            try {
                TcpClient client = (TcpClient)ar.AsyncState;
                client.EndConnect(ar);
                // The TLS handshake runs synchronously inside the callback, uses HostName as the
                // target name and validates with CertCallback.
                if (SSLEnabled) { 
                    _sslStream = new SslStream(Connection.GetStream(), true, CertCallback);
                    _sslStream.AuthenticateAsClient(HostName);
                }
                // Only a connected client gets a cleared buffer, a started read chain and
                // ConnectedEvent.
                if (Connected) {
                    ClearReceiveBuffer(); //Make sure we start totaly new and clean
                    BeginRead();

                    if (ConnectedEvent != null)
                        ConnectedEvent(this, null);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally {
                // Runs on success and on failure, so every finished attempt restarts the throttle
                // window and allows the next Reconnect.
                lock (_connectionLock) {
                    _reconnecting = false;
                    _lastReconnectAttempt = DateTime.Now;
                }
            }
        }
        #region BEGIN METHODS

        //Send a data array to the socket
        //Remember to poke the queue at completion to have it start again for for the next in line.
        private void BeginWrite(byte[] dataToSend) {
            // The state tuple carries the stream owner and the exact array written, which EndWrite
            // matches against the queue head. On failure _sending is reset so the head is retried
            // on the next poke.
            try {
                // With TLS enabled only the SslStream is written; before it exists the write fails
                // and the buffer waits for a later poke.
                if (SSLEnabled)
                    _sslStream.BeginWrite(dataToSend, 0, dataToSend.Length, endWrite, Tuple.Create<object, byte[]>(_sslStream, dataToSend));
                else
                    Connection.GetStream().BeginWrite(dataToSend, 0, dataToSend.Length, endWrite, Tuple.Create<object, byte[]>(this.Connection, dataToSend));
            }
            catch (Exception ex) {
                lock(_writeLock) {
                    _sending = false;
                }
                Logger.Error(ex);
            }
        }
        #endregion Begin Methods

        #region Read Line
        //Begin Reading data from the socket
        public void BeginRead()
        {
            try
            {
                // A fresh 4096-byte buffer for each read, so one chunk never exceeds 4096 bytes.
                _lastData = new byte[4096];
                if (SSLEnabled)
                    _sslStream.BeginRead(_lastData, 0, _lastData.Length, new AsyncCallback(this.EndRead), _sslStream);
                else
                    Connection.GetStream().BeginRead(_lastData, 0, _lastData.Length, new AsyncCallback(this.EndRead), this.Connection);
            }
            catch (Exception ex)
            {
                if (DisconnectedEvent != null)
                    DisconnectedEvent(this, null);
                Logger.Error(ex);
            }
        }

        //Complete reading data from the socket
        private void EndRead(IAsyncResult iar)
        {
            try {
                int bytesRead = 0;
                if (SSLEnabled)
                    bytesRead = _sslStream.EndRead(iar);
                else
                    bytesRead = Connection.GetStream().EndRead(iar);

                // Zero bytes means the peer closed the connection. The read chain ends here and no
                // further BeginRead is issued.
                if (bytesRead == 0) {
                    if (DisconnectedEvent != null)
                        DisconnectedEvent(this, null);
                    return;
                }

                // Get Actual length of data
                byte[] receivedBytes = new byte[bytesRead];
                // Copies only the bytes actually read from the 4096-byte buffer.
                Array.Copy(_lastData, 0, receivedBytes, 0, bytesRead);
                AddToReceivedBuffer(receivedBytes);
                // Raised on the I/O callback thread after the chunk has been appended to the
                // shared buffer.
                if (DataAvailable != null)
                    DataAvailable(this, null);
                if(Connected)
                    BeginRead(); // continue listening for this socket client
            }
            catch (Exception ex) {
                if (DisconnectedEvent != null)
                    DisconnectedEvent(this, null);
                Logger.Error(ex);
            }
        }
        #endregion

        #region Write Line

        //Completes writing to the socket and removes the sent data from the queue
        private void EndWrite(IAsyncResult iar)
        {
            try {
                var writeState = (Tuple<object, byte[]>)iar.AsyncState;
                if (SSLEnabled) {
                    if (SSLEnabled)
                        _sslStream.EndWrite(iar);
                } else {
                    ((TcpClient)writeState.Item1).GetStream().EndWrite(iar);
                }
                lock (_commandQueueLock)
                {
                    // Dequeues only if the head is still this exact array. If Reconnect replaced
                    // the queue, or a resent copy already removed it, nothing else is dropped.
                    if (_sendQueue.TryPeek(out var head) && ReferenceEquals(head, writeState.Item2)) {
                        _sendQueue.TryDequeue(out var dataSent);
                        Logger.Trace($"{HostName} - Sent Data - {UConverter.ByteArrayToHexString(dataSent)}");
                    }
                }
            }
            catch (Exception ex) {
                if (DisconnectedEvent != null)
                    DisconnectedEvent(this, null);
                Logger.Error(ex);
            }
            finally
            {
                // Always clears the flag and pokes again while data remains, even after a failed
                // write, so the head is retried.
                lock (_writeLock)
                {
                    _sending = false;
                }
                if(_sendQueue.Count > 0) 
                    PokeSendQueue();
            }
        }
        #endregion Write Line

        /// <summary>
        /// Ends the server handshake started in AuthenticateAsServer; on failure the stream is
        /// disposed and set to null.
        /// </summary>
        private void EndAuthenticateServer(IAsyncResult result) {
            try {
                _sslStream.EndAuthenticateAsServer(result);
            }
            catch (Exception ex) {
                if (_sslStream != null) {
                    _sslStream.Dispose();
                    _sslStream = null;
                }
                Logger.Error(ex);
            }
        }

        #region IDisposable Members

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (disposing) {
                Connection.Close();
                _lastData = null;
            }
        }
        #endregion IDisposable Members

        #region Socket stuff

        //Create the SSL socket from the TcpClient Stream
        public void AuthenticateAsClient(RemoteCertificateValidationCallback certCallback) {
            try {
                _sslStream = new SslStream(Connection.GetStream(), true, certCallback);
            }
            catch (Exception ex) {
                if (_sslStream != null) {
                    _sslStream.Dispose();
                    _sslStream = null;
                }
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Same 12-byte keep-alive structure as the controller base, applied to the client's
        /// underlying socket, which must exist.
        /// </summary>
        public void SetKeepAlive(uint timeBeforeFirstKeepAlive, uint interval) {
            uint dummy = 1; //whether to enable keep-alive
            List<byte> inOptionValues = new List<byte>();

            foreach (var byteval in BitConverter.GetBytes(dummy))
                inOptionValues.Add(byteval);

            foreach (var byteval in BitConverter.GetBytes(timeBeforeFirstKeepAlive))
                inOptionValues.Add(byteval);

            foreach (var byteval in BitConverter.GetBytes(interval))
                inOptionValues.Add(byteval);

            byte[] outOptionValues = BitConverter.GetBytes((int)0); //Not used for input;

            Connection.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
            Connection.Client.IOControl(IOControlCode.KeepAliveValues, inOptionValues.ToArray(), outOptionValues);
        }
        #endregion

        /// <summary>
        /// Shares its lock with RemoveFromBuffer and ClearReceiveBuffer, so appends from the read
        /// callback never interleave with trimming.
        /// </summary>
        private void AddToReceivedBuffer(byte[] dataToAdd) {
            lock(_receiveBufferLock)
                _receiveBuffer.AddRange(dataToAdd);
        }

        /// <summary>
        /// Usually called as (0, consumedCount). List.RemoveRange throws if the range runs past the
        /// buffer's end.
        /// </summary>
        public void RemoveFromBuffer(int start, int count) {
            lock(_receiveBufferLock)
                _receiveBuffer.RemoveRange(start, count);
        }

        public void ClearReceiveBuffer() {
            lock(_receiveBufferLock)
                _receiveBuffer.Clear();
        }
    }
}
