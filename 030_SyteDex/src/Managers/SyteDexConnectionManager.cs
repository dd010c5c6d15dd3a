/*
 * Keeps one TCP link to the access control server alive and moves zero-terminated text messages
 * over it. Connect arms a one-shot timer whose CommandWatcher tick re-runs every 100 ms and begins
 * an asynchronous connect. FinishConnect then raises ServerConnected, whose handler starts the
 * read chain, marks the server Connected and asks CommandManager to run the startup commands.
 * Queued commands go out one at a time, each FinishSend starting the next, and after 20 seconds
 * with no send a heartbeat goes out. Received bytes collect in _dataBuffer and are cut at each
 * zero byte for EventManager, while socket failures raise ServerDisconnected unless the state is
 * Shutdown, and that handler starts a new connect.
 */
using SyteDex.Enums;
using SyteDex.Plugin;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Managers
{
    public class SyteDexConnectionManager : ACConnectionManager
    {
        internal delegate void ConnectionHandler();

        /// <summary>
        /// After a drop this field is replaced by a new TcpClient, so the async callbacks carry the
        /// client they started on and compare it with this field.
        /// </summary>
        private TcpClient _client = null;

        /// <summary>
        /// Bytes received but not yet ended by a zero byte; it holds a partial message from one
        /// read until a later read completes it.
        /// </summary>
        private List<byte> _dataBuffer = null;

        /// <summary>
        /// These callback delegates are created once in the constructor and reused for every
        /// asynchronous connect, send and read.
        /// </summary>
        private AsyncCallback finishSend;

        private AsyncCallback finishRead;

        private AsyncCallback finishConnect;

        private DateTime _lastHeartbeatSent = DateTime.MinValue;

        private DateTime _lastHeartbeatReceived = DateTime.MinValue;

        /// <summary>
        /// Time of the last command or heartbeat send; it starts at the default DateTime, so on a
        /// new link the first idle tick can send a heartbeat at once.
        /// </summary>
        private DateTime _lastSentTime;

        /// <summary>
        /// Heartbeats sent since data last arrived; ParseResponse, a newer heartbeat reply and each
        /// new connection reset it to 0.
        /// </summary>
        private int _heartbeatRequestCount = 0;

        private ISystem _system;

        /// <summary>
        /// Outgoing command strings; enqueue and dequeue both take _commandLock.
        /// </summary>
        private Queue<string> _commandQueue = null;

        private Object _stateLock = new Object();

        private Object _commandLock = new Object();

        private TimerCallback _tcb;

        /// <summary>
        /// One-shot timer: it fires once and CommandWatcher re-arms it at the end of each tick, so
        /// ticks do not overlap.
        /// </summary>
        private Timer _pollTimer;

        internal bool Running { get; set; }

        /// <summary>
        /// True while a command send is in flight; CommandWatcher starts a command only when this
        /// is false, and FinishSend clears it once the queue is empty.
        /// </summary>
        private bool CommandSent { get; set; }

        private bool CommandAcknowledged { get; set; }

        /// <summary>
        /// Milliseconds before the first CommandWatcher tick; the next value is the delay between
        /// later ticks, and the one after is how many unanswered heartbeats are tolerated, so the
        /// fourth ends the link.
        /// </summary>
        private static readonly int TIMER_START_DELAY = 5000;

        private static readonly int COMMANDWATCHER_HEARTBEAT = 100;

        private static readonly int MAX_MISSED_HEARTBEATS = 3;

        private string _lastCommand = string.Empty;

        internal event ConnectionHandler ServerDisconnected;

        internal event ConnectionHandler ServerConnected;

        /// <summary>
        /// False when there is no client; otherwise TcpClient.Connected, which reflects the socket
        /// as of its last operation.
        /// </summary>
        internal bool Connected
        {
            get
            {
                if (_client != null)
                {
                    return _client.Connected;
                }
                return false;
            }
        }

        internal bool Connecting { get; set; }

        /// <summary>
        /// Subscribes both connection events to their handlers here, so the direct invocations
        /// elsewhere find a subscriber.
        /// </summary>
        internal SyteDexConnectionManager(SyteDexSystem system)
        {
            Stopwatch stp = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "SyteDexConnectionManager()");
            stp.Start();

            try
            {
                CommandSent = false;
                CommandAcknowledged = false;
                Running = true;
                _system = system;
                _commandQueue = new Queue<string>();
                _dataBuffer = new List<byte>();
                finishConnect = new AsyncCallback(FinishConnect);
                finishSend = new AsyncCallback(FinishSend);
                finishRead = new AsyncCallback(FinishRead);
                this.ServerDisconnected += new ConnectionHandler(HandleDisconnectedState);
                this.ServerConnected += new ConnectionHandler(HandleConnectedState);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }

            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "SyteDexConnectionManager() - Elasped Time : " + stp.ElapsedMilliseconds.ToString());
        }

        /// <summary>
        /// Starts the credential cache and creates the polling timer only on the first call. It
        /// begins a connect only when there is no client or the client reports not connected.
        /// </summary>
        public override void Connect()
        {
            Stopwatch stp = new Stopwatch();

            try
            {
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "Connect()");
                stp.Start();

                _system.CredentialHolderManager.Start();

                if (_pollTimer == null)
                {
                    _tcb = new TimerCallback(CommandWatcher);
                    // First tick after TIMER_START_DELAY; a period of -1 means no repeat.
                    _pollTimer = new Timer(_tcb, null, TIMER_START_DELAY, -1);
                }

                if (_client == null || (!_client.Connected))
                {
                    CreateClient();
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }

            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "Connect() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());

        }

        /// <summary>
        /// Stops the credential manager, which empties its cache, then closes the socket.
        /// </summary>
        public override void Disconnect()
        {
            Stopwatch stp = new Stopwatch();

            try
            {
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "Disconnect()");
                stp.Start();

                _system.CredentialHolderManager.Stop();
                CloseClient();
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }

            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "Disconnect() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());
        }

        private void CreateClient()
        {
            lock (_stateLock)
            {
                ConnectToIS2000(ConnectionState.Connecting);
            }
        }

        /// <summary>
        /// Shutdown is set before closing, so the socket errors the close causes in pending
        /// callbacks are not treated as drops and do not start a reconnect.
        /// </summary>
        private void CloseClient()
        {
            try
            {
                _system.ConfigurationManager.ServerItem.State = ConnectionState.Shutdown;
                Running = false;
                _client.Close();
                _client = null;
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
        }

        /// <summary>
        /// Reuses the existing client if there is one; only a newly created client gets keep-alive
        /// set. The client is passed as async state so FinishConnect ends the connect on the object
        /// it was started on.
        /// </summary>
        private void ConnectToIS2000(ConnectionState state)
        {

            try
            {
                if (_client == null)
                {
                    _client = new TcpClient();
                    // 10 s of idle time before the first keep-alive probe and 10 s between probes.
                    SetKeepAlive(10000, 10000);
                }

                _system.ConfigurationManager.ServerItem.State = state;
                Connecting = true;
                _client.BeginConnect(_system.ConfigurationManager.Address,
                    _system.ConfigurationManager.Port,
                    finishConnect,
                    _client);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
        }

        /// <summary>
        /// On success it raises ServerConnected. A SocketException from EndConnect means the
        /// connect failed; unless shutting down, it waits 5 s on the callback thread and raises
        /// ServerDisconnected, whose handler begins the next attempt, giving a retry about every 5
        /// s.
        /// </summary>
        private void FinishConnect(IAsyncResult iar)
        {
            Stopwatch stp = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "FinishConnect()");
            stp.Start();

            try
            {
                TcpClient outerClient = (TcpClient)iar.AsyncState;

                if (outerClient != null)
                {
                    outerClient.EndConnect(iar);

                    if (outerClient.Connected)
                    {
                        ServerConnected();
                    }
                    else
                    {
                        // EndConnect returned but the socket is not connected, so wait and try
                        // again in the Connecting state.
                        Thread.Sleep(5000);
                        ConnectToIS2000(ConnectionState.Connecting);
                    }
                }
            }
            catch (SocketException webex)
            {
                
                if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Shutdown)
                {
                    Thread.Sleep(5000);
                    ServerDisconnected();
                }

                Logger.Instance.LogException(webex);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }

            Connecting = false;

            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "FinishConnect() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());

        }

        private void BeginRead()
        {
            try
            {
                // A new 1024-byte buffer is used per read and handed over as async state with the
                // client. Chunks larger than this arrive over several reads and are joined in _dataBuffer.
                byte[] buffer = new byte[1024];
                // Reads _client once, so the state passed on matches the stream this read was
                // started on.
                TcpClient readClient = _client;

                readClient.GetStream().BeginRead(buffer, 0, buffer.Length, finishRead, new object[] { readClient, buffer });
            }
            catch (SocketException webex)
            {
                if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Shutdown)
                {
                    ServerDisconnected();
                }

                Logger.Instance.LogException(webex);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
        }

        private void FinishRead(IAsyncResult iar)
        {
            TcpClient readClient = null;
            bool closedByPeer = false;
            try
            {
                object[] readState = (object[])iar.AsyncState;
                readClient = (TcpClient)readState[0];

                if (readClient.Connected)
                {
                    int bytesRead = readClient.GetStream().EndRead(iar);
                    closedByPeer = bytesRead == 0;
                    byte[] data = new byte[bytesRead];

                    // Only the bytesRead bytes are copied. A read of 0 bytes means the server
                    // closed the link, so it is not parsed and is reported as a drop below.
                    Array.Copy((byte[])readState[1], data, bytesRead);

                    // Bytes are appended before parsing, so a message split across reads is
                    // completed by a later read.
                    _dataBuffer.AddRange(data);
                    if (!closedByPeer)
                    {
                        ParseResponse();
                    }
                }
            }
            catch (SocketException webex)
            {
                if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Shutdown)
                {
                    ServerDisconnected();
                }

                Logger.Instance.LogException(webex);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                // Another read is chained only while the socket reports connected and the server
                // has not closed it. Otherwise the drop is reported here, unless the state is Shutdown.
                if (readClient != _client)
                {
                    // A read on a replaced client ends here; the current client has its own read chain.
                }
                else if (!closedByPeer && _client != null && _client.Connected)
                {
                    BeginRead();
                }
                else
                {
                    if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Shutdown)
                    {
                        ServerDisconnected();
                        Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "Server Disconnected. - FinishRead()");
                    }
                }
            }
        }

        /// <summary>
        /// Sends only while the state is Connected; otherwise the data is dropped and FinishSend is
        /// not called, so CommandSent stays set until HandleConnectedState clears it.
        /// </summary>
        private void BeginSend(byte[] data)
        {
            try
            {
                if (_system.ConfigurationManager.ServerItem.State == ConnectionState.Connected)
                {
                    _client.Client.BeginSend(data, 0, data.Length, SocketFlags.None, finishSend, _client);
                }
            }
            catch (SocketException webex)
            {
                if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Shutdown)
                {
                    ServerDisconnected();
                }

                Logger.Instance.LogException(webex);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
        }

        /// <summary>
        /// The finally block runs after success or failure. It sends the next queued command at
        /// once, so a backlog drains back to back without waiting for the timer, or it clears
        /// CommandSent when the queue is empty.
        /// </summary>
        private void FinishSend(IAsyncResult iar)
        {
            try
            {
                _client.Client.EndSend(iar);
            }
            catch (SocketException webex)
            {
                if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Shutdown)
                {
                    ServerDisconnected();
                }

                Logger.Instance.LogException(webex);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                if (_commandQueue.Count > 0)
                {
                    ProcessSingleCommand();
                }
                else
                {
                    CommandSent = false;
                }
            }
        }

        /// <summary>
        /// When the state is Offline or Reconnecting, the current client is kept and only a new
        /// connect begins. Otherwise the state becomes Disconnected and is published, and the
        /// client is closed and dropped so ConnectToIS2000 builds a fresh one. Each call ends with
        /// a connect in the Reconnecting state, so repeated failures keep retrying.
        /// </summary>
        private void HandleDisconnectedState()
        {
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "HandleDisconnectedState()");
            if (_system.ConfigurationManager.ServerItem.State != ConnectionState.Offline
                && _system.ConfigurationManager.ServerItem.State != ConnectionState.Reconnecting)
            {
                _system.ConfigurationManager.ServerItem.State = ConnectionState.Disconnected;
                _system.StateManager.UpdateServerState();
                if (_client != null)
                {
                    _client.Close();
                }
                _client = null;
            }

            ConnectToIS2000(ConnectionState.Reconnecting);
        }

        /// <summary>
        /// The read chain starts before the state turns Connected, and only that state lets
        /// CommandWatcher and BeginSend send, so replies to the startup commands have a pending
        /// read.
        /// </summary>
        private void HandleConnectedState()
        {
            Stopwatch stp = new Stopwatch();
            stp.Start();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "HandleConnectedState()");

            _heartbeatRequestCount = 0;
            // Cleared for the new link because a send dropped on the old one never reached
            // FinishSend to clear it.
            CommandSent = false;
            BeginRead();

            _system.ConfigurationManager.ServerItem.State = ConnectionState.Connected;

            _system.CommandManager.ExecuteCommand(string.Empty, "IdentifyServer");
            _system.StateManager.UpdateServerState();

            _system.CommandManager.ExecuteCommand(string.Empty, "PopulateCredentialCache");
            _system.CommandManager.ExecuteCommand(string.Empty, "RetrieveEvents");

            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "HandleConnectedState() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());
        }

        /// <summary>
        /// Expects '|'-separated text whose second non-empty field is a time. Fewer than two fields
        /// throws IndexOutOfRangeException, which is logged, and an unparsable time leaves hbTime
        /// at MinValue and is ignored. Only a time later than _lastHeartbeatSent resets the missed
        /// count.
        /// </summary>
        internal void HeartbeatReceived(string s)
        {
            try
            {
                string[] hb = s.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);

                DateTime hbTime = DateTime.MinValue;

                DateTime.TryParse(hb[1], out hbTime);

                if (hbTime != DateTime.MinValue && _lastHeartbeatSent < hbTime)
                {
                    _lastHeartbeatReceived = hbTime;
                    _heartbeatRequestCount = 0;
                }

            }
            catch(Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
        }

        /// <summary>
        /// The string is later sent as UTF-8 exactly as queued and nothing is appended, so any
        /// terminator, like the zero byte ending the heartbeat, must already be in it.
        /// </summary>
        internal void QueueCommand(string s)
        {
            lock (_commandLock)
            {
                string line = s;
                _commandQueue.Enqueue(line);
            }
        }

        /// <summary>
        /// Each tick takes at most one action, in priority order: start a queued command if none is
        /// in flight, else send a heartbeat after 20 s with no send, else drop the link once too
        /// many heartbeats are unanswered. Example: with no data received, four heartbeats 20 s
        /// apart raise the count to 4, and the next tick that sends no heartbeat raises
        /// ServerDisconnected.
        /// </summary>
        private void CommandWatcher(object placeholderObject)
        {
            try
            {
                String heartbeat = "RC999||||||\0";

                if (_client != null && _client.Connected && _system.ConfigurationManager.ServerItem.State == ConnectionState.Connected)
                {
                    if (!CommandSent && _commandQueue.Count > 0)
                    {
                        CommandSent = true;
                        ProcessSingleCommand();
                    }
                    else if (_lastSentTime.AddSeconds(20) < DateTime.Now && _lastHeartbeatSent.AddSeconds(20) < DateTime.Now)
                    {
                        _lastSentTime = DateTime.Now;
                        BeginSend(Encoding.UTF8.GetBytes(heartbeat));
                        _heartbeatRequestCount++;
                    }
                    else if (_heartbeatRequestCount > MAX_MISSED_HEARTBEATS)
                    {
                        ServerDisconnected();
                        Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "CommandWatcher() - Miss max heartbeats. " + _heartbeatRequestCount.ToString());
                    }
                }
                else if (_client != null && !_client.Connected && _system.ConfigurationManager.ServerItem.State == ConnectionState.Connected)
                {
                    ServerDisconnected();
                    Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "CommandWatcher() Client Not connected");
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                // Re-armed in finally, so an exception in a tick does not end the polling.
                _pollTimer.Change(COMMANDWATCHER_HEARTBEAT, -1);
            }
        }

        /// <summary>
        /// Builds the 12-byte keep-alive structure for IOControl from three 4-byte values in order:
        /// the on flag (dummy = 1), ms before the first probe, and ms between probes. Setting
        /// KeepAlive alone would use the system default timings. It needs _client to exist.
        /// </summary>
        private void SetKeepAlive(uint timeBeforeFirstKeepAlive, uint interval)
        {
            uint dummy = 1;

            List<byte> inOptionValues = new List<byte>();

            foreach (byte b in BitConverter.GetBytes(dummy))
            {
                inOptionValues.Add(b);
            }
            foreach (byte b in BitConverter.GetBytes(timeBeforeFirstKeepAlive))
            {
                inOptionValues.Add(b);
            }
            foreach (byte b in BitConverter.GetBytes(interval))
            {
                inOptionValues.Add(b);
            }

            byte[] outOptionValues = BitConverter.GetBytes(0);
                        
            _client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
            _client.Client.IOControl(IOControlCode.KeepAliveValues, inOptionValues.ToArray(), outOptionValues);
         }

        /// <summary>
        /// Cuts _dataBuffer at each zero byte, decodes the bytes up to and including it as UTF-8,
        /// and trims the zero and trailing white space before handing the text to EventManager.
        /// Example: buffer "AB\0CD\0E" yields "AB", then "CD", and leaves "E" for the next read.
        /// Decoding only whole messages keeps a multi-byte character that is split between reads
        /// intact.
        /// </summary>
        private void ParseResponse()
        {
            int index = -1;
            try
            {
                Stopwatch stp = new Stopwatch();
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "ParseResponse()");
                stp.Start();

                while (_dataBuffer.Contains((byte)0))
                {
                    index = _dataBuffer.IndexOf((byte)0);
                    string result = Encoding.UTF8.GetString(_dataBuffer.GetRange(0, index + 1).ToArray());
                    _dataBuffer.RemoveRange(0, index + 1);
                    _system.EventManager.ParseReceivedEvent(result.TrimEnd('\0').TrimEnd(null));
                }

                // Any received data counts as a sign of life, even when it holds no complete
                // message.
                _heartbeatRequestCount = 0;

                stp.Stop();
                Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "ParseResponse() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());
            }
            catch (Exception ex)
            {
                // Writes the raw buffer and the last cut index to the log to help diagnose the
                // failure.
                Logger.Instance.LoggerWriteLine(LoggingLevel.Error, _dataBuffer.ToArray());
                Logger.Instance.LoggerWriteLine(LoggingLevel.Error, "Index = " + index.ToString());
                Logger.Instance.LogException(ex);
            }
        }

        private bool NeedsProcessQueue()
        {
            if (_client != null
              && _client.Connected
              && _system.ConfigurationManager.ServerItem.State == ConnectionState.Connected
              && !CommandSent)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Callers check that the queue is not empty first, because Dequeue throws on an empty
        /// queue. Setting _lastSentTime delays the next heartbeat by 20 s after any command.
        /// </summary>
        private void ProcessSingleCommand()
        {
            _lastSentTime = DateTime.Now;
            lock (_commandLock)
            {
                CommandSent = true;
                _lastCommand = _commandQueue.Dequeue();
                byte[] data = Encoding.UTF8.GetBytes(_lastCommand);
                Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "ProcessSingleCommand() - Data Sent to Server : " + _lastCommand);
                BeginSend(data);

                
            }
        }
    }
}
