/*
 * Bridges the controller framework to up to four TCP links, a primary and a secondary for each of
 * two APIs named RCGIF and ELI in the code. It builds binary frames for elevator calls, floor
 * masks and access grants, and it parses the frames that come back. Connect opens each link whose
 * address is non-empty and hooks the same connect, disconnect and data handlers to all of them.
 * Each ProcessQueues pass reconnects dropped links, sends a heartbeat on any connected link that
 * has been idle for ten seconds, then dequeues at most one command, encodes it and enqueues the
 * bytes on the primary and, when present, the secondary link of the matching API. Incoming bytes
 * collect in each socket's buffer, are cut into frames by their length field and routed by source
 * address to parsers that mostly log. Every outgoing frame starts with a 9-byte header of marker,
 * length, destination and source, written in host byte order, with the marker telling the receiver
 * which order that is.
 */
namespace VELDADEXInterface
{
    using IS2000Common;
    using IS2000Common.BaseClass;
    using IS2000Common.Enums;
    using IS2000Common.Network;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Text;
    using System.Linq;
    using System.Timers;

    /// <summary>
    /// Keeps one socket field per link, and a null field means that link was never configured. The
    /// command queue and its lock come from the Controller base class; QueueCommand and
    /// ProcessQueues are the only places here that touch the queue, and both hold the lock.
    /// </summary>
    internal class VELDADEXController : Controller
    {
        /// <summary>
        /// Receives the host name of the socket a frame came from and one complete frame, header
        /// included, already cut out of that socket's receive buffer.
        /// </summary>
        private delegate void ProcessMessageDelegate(string hostname, byte[] msg);

        /// <summary>
        /// Supplies the 32-bit IDs written into the ID field of each call and mask frame; nothing
        /// here stores them or matches replies against them.
        /// </summary>
        private Random _idGenerator;
        private string _primaryRCGIFAddress;
        private string _secondaryRCGIFAddress;
        private string _primaryELIAddress;
        private string _secondaryELIAddress;
        private int _primaryRCGIFPort;
        private int _secondaryRCGIFPort;
        private int _primaryELIPort;
        private int _secondaryELIPort;

        // Heartbeat every 10 seconds
        private int _heartbeatTimer = 10; 
        private int _missedHeartbeatCount = 0;

        /// <summary>
        /// Stay null until Connect finds a non-empty address for that link; ProcessQueues and
        /// Disconnect skip null sockets.
        /// </summary>
        private ISSocket _primaryRCGIFSocket = null;
        private ISSocket _secondaryRCGIFSocket = null;
        private ISSocket _primaryELISocket = null;
        private ISSocket _secondaryELISocket = null;

        /// <summary>
        /// Bound to ParseMessage in the constructor and invoked synchronously from
        /// VeldadexDataReceived, so parsing runs on whatever thread raised the socket's
        /// DataAvailable event.
        /// </summary>
        ProcessMessageDelegate ProcessMessage;

        /// <summary>
        /// RCGIF-only setup: it passes empty ELI addresses and zero ports, so Connect skips both
        /// ELI links and ELI mask or access frames are never sent.
        /// </summary>
        public VELDADEXController(uint controllerID, string primaryRCGIFAddress, string secondaryRCGIFAddress, int primaryRCGIFPort, int secondaryRCGIFPort) :
            this(controllerID, primaryRCGIFAddress, secondaryRCGIFAddress, string.Empty, string.Empty, primaryRCGIFPort, secondaryRCGIFPort, 0, 0)
        {
        }

        /// <summary>
        /// Only stores settings and logs them; no socket is opened until Connect is called. Any
        /// exception while storing or logging is logged and swallowed, so the object can be built
        /// with some fields unset.
        /// </summary>
        public VELDADEXController(uint controllerID, string primaryRCGIFIP, string secondaryRCGIFIP, string primaryELIAddress, string secondaryELIAddress, int primaryRCGIFPort, int secondaryRCGIFPort, int primaryELIPort, int secondaryELIPort)
        {
            // Has to be set before any socket can deliver data, since VeldadexDataReceived calls
            // it without a null check.
            ProcessMessage = new ProcessMessageDelegate(ParseMessage);

            // Times only the constructor body; the elapsed milliseconds go to the TRACE log below.
            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            try
            {
                _primaryRCGIFAddress = primaryRCGIFIP;
                _primaryELIAddress = primaryELIAddress;
                _secondaryRCGIFAddress = secondaryRCGIFIP;
                _secondaryELIAddress = secondaryELIAddress;
                _primaryRCGIFPort = primaryRCGIFPort;
                _primaryELIPort = primaryELIPort;
                _secondaryRCGIFPort = secondaryRCGIFPort;
                _secondaryELIPort = secondaryELIPort;
                _controllerID = controllerID;
                _idGenerator = new Random();
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Primary RCGIF - " + _primaryRCGIFAddress + ":" + _primaryRCGIFPort.ToString());
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Secondary RCGIF - " + _secondaryRCGIFAddress + ":" + _secondaryRCGIFPort.ToString());
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Primary ELI - " + _primaryELIAddress + ":" + _primaryELIPort.ToString());
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Secondary ELI - " + _secondaryELIAddress + ":" + _secondaryELIPort.ToString());
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exception, ex);
            }
            stopwatch.Stop();

            // Written after the try block, so the timing line appears even when an exception was
            // caught above.
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.TRACE, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Address - VELDADEXController() Elapsed Time:" + stopwatch.ElapsedMilliseconds.ToString());
        }

        /// <summary>
        /// Closes and disposes each configured socket. The fields keep their references afterwards,
        /// so a later ProcessQueues pass still sees non-null sockets.
        /// </summary>
        public override void Disconnect()
        {

            // Each link is checked on its own, so a partly configured controller with only some
            // links set still disconnects cleanly.
            if (_primaryRCGIFSocket != null)
            {
                _primaryRCGIFSocket.Close();
                _primaryRCGIFSocket.Dispose();
            }
            if (_secondaryRCGIFSocket != null)
            {
                _secondaryRCGIFSocket.Close();
                _secondaryRCGIFSocket.Dispose();
            }
            if (_primaryELISocket != null)
            {
                _primaryELISocket.Close();
                _primaryELISocket.Dispose();
            }
            if(_secondaryELISocket != null)
            {
                _secondaryELISocket.Close();
                _secondaryELISocket.Dispose();
            }
        }

        /// <summary>
        /// Creates and starts all four links the same way; only the address and port differ.
        /// Exceptions are logged, and links set up before the failing one keep their sockets and
        /// handlers. Calling Connect again replaces the socket fields without closing the earlier
        /// sockets.
        /// </summary>
        public override void Connect()
        {
            try
            {
                // Only a non-empty address enables a link; the RCGIF-only constructor relies on
                // this to skip the ELI pair.
                if(_primaryRCGIFAddress != string.Empty)
                {
                    _primaryRCGIFSocket = new ISSocket();
                    _primaryRCGIFSocket.HostName = _primaryRCGIFAddress;
                    _primaryRCGIFSocket.Port = _primaryRCGIFPort;
                    _primaryRCGIFSocket.ClearQueueOnDisconnect = true;
                    // All links share these three handlers, which tell links apart by the sender
                    // socket's host name and port.
                    _primaryRCGIFSocket.ConnectedEvent += new ConnectedEventHandler(SocketConnected);
                    _primaryRCGIFSocket.DisconnectedEvent += new DisconnectedEventHandler(SocketDisconnected);
                    _primaryRCGIFSocket.DataAvailable += new ISSocketDataAvailableEventHandler(VeldadexDataReceived);
                    // Starts the connection without waiting for it; SocketConnected raises the
                    // online event once it succeeds.
                    _primaryRCGIFSocket.BeginConnect();
                }
                if(_secondaryRCGIFAddress != string.Empty)
                {
                    _secondaryRCGIFSocket = new ISSocket();
                    _secondaryRCGIFSocket.HostName = _secondaryRCGIFAddress;
                    _secondaryRCGIFSocket.Port = _secondaryRCGIFPort;
                    _secondaryRCGIFSocket.ClearQueueOnDisconnect = true;
                    _secondaryRCGIFSocket.ConnectedEvent += new ConnectedEventHandler(SocketConnected);
                    _secondaryRCGIFSocket.DisconnectedEvent += new DisconnectedEventHandler(SocketDisconnected);
                    _secondaryRCGIFSocket.DataAvailable += new ISSocketDataAvailableEventHandler(VeldadexDataReceived);
                    _secondaryRCGIFSocket.BeginConnect();
                }
                if (_primaryELIAddress != string.Empty)
                {
                    _primaryELISocket = new ISSocket();
                    _primaryELISocket.HostName = _primaryELIAddress;
                    _primaryELISocket.Port = _primaryELIPort;
                    _primaryELISocket.ClearQueueOnDisconnect = true;
                    _primaryELISocket.ConnectedEvent += new ConnectedEventHandler(SocketConnected);
                    _primaryELISocket.DisconnectedEvent += new DisconnectedEventHandler(SocketDisconnected);
                    _primaryELISocket.DataAvailable += new ISSocketDataAvailableEventHandler(VeldadexDataReceived);
                    _primaryELISocket.BeginConnect();
                }
                if (_secondaryELIAddress != string.Empty)
                {
                    _secondaryELISocket = new ISSocket();
                    _secondaryELISocket.HostName = _secondaryELIAddress;
                    _secondaryELISocket.Port = _secondaryELIPort;
                    _secondaryELISocket.ClearQueueOnDisconnect = true;
                    _secondaryELISocket.ConnectedEvent += new ConnectedEventHandler(SocketConnected);
                    _secondaryELISocket.DisconnectedEvent += new DisconnectedEventHandler(SocketDisconnected);
                    _secondaryELISocket.DataAvailable += new ISSocketDataAvailableEventHandler(VeldadexDataReceived);
                    _secondaryELISocket.BeginConnect();
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exception, ex);
            }
        }

        /// <summary>
        /// Runs one maintenance-and-send pass. The steps go in this order: reconnect, heartbeat,
        /// then at most one command. A backlog of N commands therefore needs N passes, and the
        /// heartbeat check sees a link that this pass has just started reconnecting as not yet
        /// connected.
        /// </summary>
        public override void ProcessQueues()
        {
            byte[] buffer = null;
            string messageType = string.Empty;
            uint passengerID = 0;
            string userID = "";

            // Attempt automatic VELDADEX Reconnect
            if (_primaryRCGIFSocket != null && !_primaryRCGIFSocket.Connected)
            {
                // Each dropped link is retried on every pass, with no back-off here; the four
                // links are handled independently.
                _primaryRCGIFSocket.Reconnect();
            }

            if (_secondaryRCGIFSocket != null && !_secondaryRCGIFSocket.Connected)
            {
                _secondaryRCGIFSocket.Reconnect();
            }

            if (_primaryELISocket != null && !_primaryELISocket.Connected)
            {
                _primaryELISocket.Reconnect();
            }

            if (_secondaryELISocket != null && !_secondaryELISocket.Connected)
            {
                _secondaryELISocket.Reconnect();
            }

            // Send heartbeat every 10 seconds
            if (_primaryRCGIFSocket != null && _primaryRCGIFSocket.LastSentTime.AddSeconds(_heartbeatTimer) < DateTime.Now && _primaryRCGIFSocket.Connected)
            {
                // The test above compares LastSentTime plus _heartbeatTimer seconds with now, so
                // any frame sent in the last 10 seconds, command or heartbeat, postpones the next
                // heartbeat. For example, if the last send was at 12:00:05, no heartbeat goes out
                // before a pass after 12:00:15.
                _primaryRCGIFSocket.Enqueue(GenerateHeartbeat(VeldadexAPI.RCGIF));
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, "Heartbeat sent to VELDADEX Primary RCGIF Server - " + _primaryRCGIFAddress + ":" + _primaryRCGIFPort.ToString());
            }

            if (_secondaryRCGIFSocket != null && _secondaryRCGIFSocket.LastSentTime.AddSeconds(_heartbeatTimer) < DateTime.Now && _secondaryRCGIFSocket.Connected)
            {
                _secondaryRCGIFSocket.Enqueue(GenerateHeartbeat(VeldadexAPI.RCGIF));
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, "Heartbeat sent to VELDADEX Secondary RCGIF Server - " + _secondaryRCGIFAddress + ":" + _secondaryRCGIFPort.ToString());
            }

            if (_primaryELISocket != null && _primaryELISocket.LastSentTime.AddSeconds(_heartbeatTimer) < DateTime.Now && _primaryELISocket.Connected)
            {
                _primaryELISocket.Enqueue(GenerateHeartbeat(VeldadexAPI.ELI));
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, "Heartbeat sent to VELDADEX Primary ELI Server - " + _primaryELIAddress + ":" + _primaryELIPort.ToString());
            }

            if (_secondaryELISocket != null && _secondaryELISocket.LastSentTime.AddSeconds(_heartbeatTimer) < DateTime.Now && _secondaryELISocket.Connected)
            {
                _secondaryELISocket.Enqueue(GenerateHeartbeat(VeldadexAPI.ELI));
                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, "Heartbeat sent to VELDADEX Secondary ELI Server - " + _secondaryELIAddress + ":" + _secondaryELIPort.ToString());
            }

            // ProcessingQueue is the same flag NeedsProcessQueue reads; setting it before the work
            // and clearing it in finally keeps a second pass from dequeuing while one is running.
            if (!ProcessingQueue)
            {
                ProcessingQueue = true;

                try
                {
                    // Commands are taken under _commandListLock, and QueueCommand adds under
                    // the same lock.
                    lock (_commandListLock)
                    {
                        // Only one command is taken per pass, even if more are waiting.
                        if (_commandQueue.Count > 0)
                        {
                            // The command leaves the queue before it is decoded, so a command
                            // whose parameters fail to cast is dropped after the exception is
                            // logged, not retried.
                            var curCmd = _commandQueue.Dequeue();
                            // Call Elevator Command
                            switch (curCmd.CommandType)
                            {
                                case ISCommandType.CallElevator:
                                    // These are unboxing casts, so each parameter must be stored
                                    // as exactly the type named here, for example a ushort for
                                    // terminalID; a boxed int would throw InvalidCastException and
                                    // land in the catch below.
                                    ushort terminalID = (UInt16)curCmd.Parameters["terminalID"];
                                    passengerID = (uint)curCmd.Parameters["userID"];
                                    byte sourceFloor = (byte)curCmd.Parameters["sourceFloor"];
                                    byte destFloor = (byte)curCmd.Parameters["destFloor"];
                                    byte sourceSide = (byte)curCmd.Parameters["sourceSide"];
                                    byte destinationSide = (byte)curCmd.Parameters["destinationSide"];

                                    // The same byte array goes to both RCGIF links, so they both
                                    // receive an identical call ID and timestamp.
                                    buffer = GenerateElevatorCall(terminalID, passengerID, sourceFloor, destFloor, sourceSide, destinationSide);

                                    _primaryRCGIFSocket.Enqueue(buffer);
                                    if (_secondaryRCGIFSocket != null)
                                        _secondaryRCGIFSocket.Enqueue(buffer);

                                    // If communication logging is enabled, save a copy of the raw data
                                    if ((Logger.Instance.LogLevel & ISLoggingLevel.Communication) == ISLoggingLevel.Communication)
                                    {
                                        // Builds a space-separated two-digit hex dump, for example
                                        // bytes 0x81 0x38 become "81 38 ". It is built only when
                                        // Communication logging is on, which saves the string work
                                        // otherwise.
                                        StringBuilder sb = new StringBuilder();
                                        foreach (byte b in buffer)
                                        {
                                            sb.Append(b.ToString("X2") + " ");
                                        }
                                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + _primaryRCGIFSocket.RemoteAddress + " - Call Elevator - " + sb.ToString());
                                        if(_secondaryRCGIFSocket != null)
                                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + _secondaryRCGIFSocket.RemoteAddress + " Call Elevator - " + sb.ToString());
                                    }
                                    break;
                                // Accepted and dequeued but sends nothing on these links.
                                case ISCommandType.LocalOutput:
                                    break;
                                case ISCommandType.VeldadexELIData:
                                    {
                                        // ELI mask commands carry the access state and a MaskType
                                        // string; the string chooses one of four frame builders,
                                        // and the floors or mask parameter that builder needs must
                                        // be present.
                                        ACSState iState = (ACSState)curCmd.Parameters["state"];
                                        messageType = (string)curCmd.Parameters["MaskType"];

                                        // The comparisons are exact and case-sensitive. A MaskType
                                        // that matches none of the four leaves buffer null, and
                                        // the null checks below then keep anything from being
                                        // enqueued.
                                        if (messageType == "GlobalDOPMask")
                                        {
                                            List<VELDADEXFloor> iFloors = (List<VELDADEXFloor>)curCmd.Parameters["floors"];
                                            buffer = GenerateGlobalMaskDOP(iState, iFloors);
                                        }

                                        else if (messageType == "GlobalCOPMask")
                                        {
                                            List<VELDADEXFloor> iFloors = (List<VELDADEXFloor>)curCmd.Parameters["floors"];
                                            buffer = GenerateGlobalMaskCOP(iState, iFloors);
                                        }

                                        else if (messageType == "LocalDOPMask")
                                        {
                                            VELDADEXMask iMask = (VELDADEXMask)curCmd.Parameters["mask"];
                                            buffer = GenerateLocalMaskDOP(iState, iMask);
                                        }

                                        else if (messageType == "LocalCOPMask")
                                        {
                                            VELDADEXMask iMask = (VELDADEXMask)curCmd.Parameters["mask"];
                                            buffer = GenerateLocalMaskCOP(iState, iMask);
                                        }

                                        // ELI frames go only to the ELI sockets; each one
                                        // configured gets the same buffer.
                                        if (_primaryELISocket != null && buffer != null)
                                            _primaryELISocket.Enqueue(buffer);
                                        if (_secondaryELISocket != null && buffer != null)
                                            _secondaryELISocket.Enqueue(buffer);

                                        // If communication logging is enabled, save a copy of the raw data
                                        if ((Logger.Instance.LogLevel & ISLoggingLevel.Communication) == ISLoggingLevel.Communication)
                                        {
                                            StringBuilder sb = new StringBuilder();
                                            foreach (byte b in buffer)
                                            {
                                                sb.Append(b.ToString("X2") + " ");
                                            }
                                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + _primaryRCGIFAddress + " - " + messageType + " - " + sb.ToString());
                                            if (_secondaryRCGIFSocket != null)
                                                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + _secondaryRCGIFAddress + " - " + messageType + " - " + sb.ToString());
                                        }
                                    }
                                    break;
                                case ISCommandType.VeldadexDOPData:
                                    {
                                        // UserID is read as a string for the two grant builders.
                                        // AccessDenied instead reads the DOP and Floor parameters,
                                        // both unboxed as UInt16.
                                        messageType = (string)curCmd.Parameters["MaskType"];
                                        userID = (string)curCmd.Parameters["UserID"];
                                        if (messageType == "DOPOpenCall")
                                        {
                                            VELDADEXMask iMask = (VELDADEXMask)curCmd.Parameters["mask"];
                                            ushort openTime = (ushort)curCmd.Parameters["OpenTime"];
                                            buffer = GenerateAccessGrantedDOP(userID, openTime, iMask);
                                        }
                                        else if (messageType == "COPOpenCall")
                                        {
                                            VELDADEXMask iMask = (VELDADEXMask)curCmd.Parameters["mask"];
                                            ushort openTime = (ushort)curCmd.Parameters["OpenTime"];
                                            buffer = GenerateAccessGrantedCOP(userID, openTime, iMask);
                                        }
                                        else if (messageType == "AccessDenied")
                                        {
                                            UInt16 iMask = (UInt16)curCmd.Parameters["DOP"];
                                            UInt16 floorID = (UInt16)curCmd.Parameters["Floor"];
                                            // The DOP value is narrowed to one byte here, so only
                                            // its low 8 bits reach the frame; for example, 0x0105
                                            // becomes 0x05.
                                            buffer = GenerateAccessDenied((byte)iMask, floorID);
                                        }
                                        if (_primaryELISocket != null && buffer != null)
                                            _primaryELISocket.Enqueue(buffer);
                                        if (_secondaryELISocket != null && buffer != null)
                                            _secondaryELISocket.Enqueue(buffer);

                                        // If communication logging is enabled, save a copy of the raw data
                                        if ((Logger.Instance.LogLevel & ISLoggingLevel.Communication) == ISLoggingLevel.Communication)
                                        {
                                            StringBuilder sb = new StringBuilder();
                                            foreach (byte b in buffer)
                                            {
                                                sb.Append(b.ToString("X2") + " ");
                                            }
                                            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + _primaryRCGIFAddress + " - " + messageType + " - " + sb.ToString());
                                            if (_secondaryRCGIFSocket != null)
                                                Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + _secondaryRCGIFAddress + " - " + messageType + " - " + sb.ToString());
                                        }

                                    }
                                    break;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in decoding, encoding or enqueuing ends up here with the
                    // controller ID, and the command stays removed from the queue.
                    Logger.Instance.LogException(ISLoggingLevel.Exception, "Controller " + ControllerID.ToString(), "ProcessQueues()", ex);
                }
                finally
                {
                    // Cleared in finally, so a throwing command cannot leave the flag set and stop
                    // every later pass.
                    ProcessingQueue = false;
                }
            }
        }

        protected override void ControllerOnlineMessage()
        {
            ISMessage msg = new ISMessage();

            msg.ControllerID = _controllerID;
            msg.CommandType = ISCommandType.ISMsgs;
            msg.IPAddress = _primaryRCGIFAddress;
            msg.PointType = ISPoint.Device;
            msg.results.Add("event0", "PO001|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|2|CONTROLLER|||");
        }

        /// <summary>
        /// Builds a PO001 event whose pipe-separated fields are the time, the controller ID, the
        /// word CONTROLLER, the link's IP and its port. It logs the event and raises it through
        /// OnEventAvailable, so one event fires per link that connects.
        /// </summary>
        private void ControllerOnlineMessage(string ipAddress, int port)
        {
            ISMessage msg = new ISMessage();

            msg.ControllerID = _controllerID;
            msg.CommandType = ISCommandType.ISMsgs;
            msg.IPAddress = ipAddress;
            msg.PointType = ISPoint.Device;
            msg.results.Add("event0", "PO001|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + (ControllerID.ToString()) + "|CONTROLLER|" + ipAddress + "|" + port.ToString() + "|");
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, msg.results["event0"]);
            // OnEventAvailable is the base-class hook that hands the message to whoever listens to
            // this controller.
            OnEventAvailable(new ISMessageArgs() { message = msg });
        }

        /// <summary>
        /// Same layout as the online event but with code PO003; it fires once per link that drops.
        /// </summary>
        private void ControllerOfflineMessage(string ipAddress, int port)
        {
            ISMessage msg = new ISMessage();

            msg.ControllerID = _controllerID;
            msg.CommandType = ISCommandType.ISMsgs;
            msg.IPAddress = ipAddress;
            msg.PointType = ISPoint.Device;

            // Add details to output string
            msg.results.Add("event0", "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + (ControllerID.ToString()) + "|CONTROLLER|" + ipAddress + "|" + port.ToString() + "|");
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, msg.results["event0"]);
            OnEventAvailable(new ISMessageArgs() { message = msg });
        }

        /// <summary>
        /// Raises PO003 for the primary RCGIF link.
        /// </summary>
        protected override void ControllerOfflineMessage()
        {
            ControllerOfflineMessage(_primaryRCGIFAddress, _primaryRCGIFPort);
        }

        /// <summary>
        /// ProcessQueues also keeps the links up and sends the heartbeats, so it runs on every
        /// watcher tick unless a pass is still running.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            return !ProcessingQueue;
        }

        /// <summary>
        /// Commands are framed and sent by ProcessQueues; sending one queues it there.
        /// </summary>
        protected override void SendCommand(ISCommand cmd)
        {
            QueueCommand(cmd);
        }

        /// <summary>
        /// Replies are only logged, so no command waits for an answer to be sent again.
        /// </summary>
        protected override void ResendCommand()
        {
        }

        /// <summary>
        /// Thread entry point for commands; the lock matches the one ProcessQueues holds while
        /// dequeuing.
        /// </summary>
        internal void QueueCommand(ISCommand cmd)
        {
            lock (_commandListLock)
            {
                _commandQueue.Enqueue(cmd);
            }
        }

        /// <summary>
        /// Cuts complete frames out of the socket's accumulated receive buffer and hands each one
        /// to ProcessMessage, then drops the consumed bytes. Bytes after the last complete frame
        /// stay in the buffer for the next callback.
        /// </summary>
        private void VeldadexDataReceived(object sender)
        {
            ISSocket socket = (ISSocket)sender;
            // Records whether this call set ProcessingData, so the finally block clears only a
            // flag it owns.
            bool ownsFlag = false;

            try
            {
                // The flag keeps a second DataAvailable callback on the same socket from parsing
                // the same buffer at once; that callback returns without work and only the
                // callback that set the flag clears it.
                if (!socket.ProcessingData)
                {
                    socket.ProcessingData = true;
                    ownsFlag = true;

                    // Works on a snapshot, so bytes that arrive during parsing are not seen until
                    // a later callback.
                    byte[] receivedData = socket.ReceivedDataBuffer.ToArray();
                    // Holds the end offset of the last complete frame found; it stays -1 when no
                    // frame was complete, and then nothing is removed.
                    int ndx = -1;

                    // Scans byte by byte for a marker. A candidate that fails the checks is
                    // skipped, and the scan goes on at the next byte.
                    for (int i = 0; i < receivedData.Length; i++)
                    {
                        // A marker byte, 0x80 or 0x81, needs four more bytes after it to hold the
                        // length; a marker among the last four bytes waits for more data.
                        if ((receivedData[i] == (byte)128 || receivedData[i] == (byte)129) && i + 4 < receivedData.Length)
                        {
                            // 0x80 marks big-endian fields. The four length bytes are then
                            // reversed before BitConverter reads them, which yields the sender's
                            // value on a little-endian host.
                            bool reversed = (receivedData[i] == (byte)128) ? true : false;
                            byte[] byteArray = new byte[4];
                            Array.Copy(receivedData, i + 1, byteArray, 0, 4);
                            if (reversed) Array.Reverse(byteArray);
                            // The length counts the whole frame, marker and header included. For
                            // example, the bytes 81 11 00 00 00 give 17, the heartbeat size.
                            uint messageSize = BitConverter.ToUInt32(byteArray, 0);
                            // The size must cover at least the 9-byte header, and the whole frame
                            // must already be in the snapshot. The sum is computed as a long,
                            // since uint plus int widens, so a huge length cannot wrap past this
                            // check.
                            if (messageSize >= 9 && (messageSize + i) <= receivedData.Length)
                            {
                                byte[] msgBytes = new byte[messageSize];
                                Array.Copy(receivedData, i, msgBytes, 0, msgBytes.Length);
                                // Runs the parser inline; an exception thrown there stops the
                                // scan, and the catch below skips the removal, so the frame stays
                                // buffered.
                                ProcessMessage.Invoke(socket.HostName, msgBytes);
                                ndx = i + (int)messageSize;
                                // The loop's i++ then starts the next scan at ndx. For example,
                                // with a 17-byte frame at offset 0, the scan resumes at 17.
                                i = ndx - 1;
                            }
                        }
                    }
                    // Remove that part (if any) in the buffer
                    if (ndx > 0)
                    {
                        // Removes everything before the end of the last complete frame, including
                        // any stray bytes ahead of a frame. For example, in a 30-byte buffer
                        // holding a 17-byte frame followed by an incomplete 20-byte one, 17 bytes
                        // are removed and 13 remain.
                        socket.ReceivedDataBuffer.RemoveRange(0, ndx);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Instance.LogException(ISLoggingLevel.Exception, e);
            }
            finally
            {
                // Cleared even after an exception, so the socket's next data callback can parse
                // again.
                if (ownsFlag)
                    socket.ProcessingData = false;
            }
        }

        /// <summary>
        /// Builds a 17-byte frame: 1 marker + 4 length + 2 destination + 2 source + 8 time = 17,
        /// with no other payload.
        /// </summary>
        private byte[] GenerateHeartbeat(VeldadexAPI api)
        {
            List<byte> buffer = new List<byte>();
            // BitConverter writes in host order, so the marker advertises that order: 0x81 for
            // little-endian and 0x80 for big-endian, the same rule VeldadexDataReceived and
            // ParseMessage use when reading.
            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            uint lengthTotal = 17;
            ushort destAddress = 0x8000;
            ushort sourceAddress = 0x8002;
            // DateTime.ToFileTime gives 100-nanosecond ticks since 1601 in UTC, so this field is
            // UTC even though DateTime.Now is local.
            long messageTime = DateTime.Now.ToFileTime();

            // Only the destination depends on the API; the source address is the same for both.
            switch (api)
            {
                case VeldadexAPI.ELI:
                    destAddress = 0x8002;
                    break;
                case VeldadexAPI.RCGIF:
                    destAddress = 0x8000;
                    break;
            }

            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(messageTime));

            return buffer.ToArray();
        }

        /// <summary>
        /// Builds a 56-byte call frame: 9 header bytes, then 20 common bytes (command 2, status 1,
        /// preference 1, ID 4, response address 4, time 8), then 27 call bytes (terminal 2, port 2,
        /// flag 1, 16-byte pass ID, source floor, source side, destination floor, destination side,
        /// token valid, token priority); 9 + 20 + 27 = 56.
        /// </summary>
        private byte[] GenerateElevatorCall(ushort terminalID, uint tempPassengerID, byte sourceFloor, byte destinationFloor, byte sourceSide, byte destinationSide)
        {
            List<byte> buffer = new List<byte>();
            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            uint lengthTotal = 56;
            ushort destAddress = 0x8000;
            ushort sourceAddress = 0x8000;

            ushort cmdCode = 1;
            byte status = 1;
            byte respTypePreference = 0;
            // Gets a fresh random ID for each call frame, so the frame from one command differs
            // from a later resend of the same call.
            uint ecid = GenerateMessageID();
            uint respAddrSap = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            ushort terminalPort = 10;
            byte passAuthnReq = 1;
            // Sixteen zero bytes; the passenger ID passed in is not copied into this field.
            byte[] tempPassID = new byte[16];
            byte tempPassTokenValid = 1;
            byte tempPassTokenPriority = 255;
            
            // The append order below is the wire order, and lengthTotal must change with it if any
            // field is added or resized.
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(cmdCode));
            buffer.Add(status);
            buffer.Add(respTypePreference);
            buffer.AddRange(BitConverter.GetBytes(ecid));
            buffer.AddRange(BitConverter.GetBytes(respAddrSap));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            buffer.AddRange(BitConverter.GetBytes(terminalID));
            buffer.AddRange(BitConverter.GetBytes(terminalPort));
            buffer.Add(passAuthnReq);
            buffer.AddRange(tempPassID);
            buffer.Add(sourceFloor);
            buffer.Add(sourceSide);
            buffer.Add(destinationFloor);
            buffer.Add(destinationSide);
            buffer.Add(tempPassTokenValid);
            buffer.Add(tempPassTokenPriority);
            return buffer.ToArray();
        }

        /// <summary>
        /// Random.Next returns a value from 0 to int.MaxValue - 1, so every ID is below 2^31 and
        /// repeats are possible.
        /// </summary>
        private uint GenerateMessageID()
        {
            return (uint)_idGenerator.Next();
        }

        /// <summary>
        /// Splits off the 9-byte header, reads its fields in the byte order the marker gives, and
        /// hands the rest to a parser chosen by source address.
        /// </summary>
        private void ParseMessage(string hostname, byte[] msg)
        {
            // Frames shorter than the header are ignored. VeldadexDataReceived already requires at
            // least 9 bytes, so this guards direct callers.
            if (msg == null || msg.Length < 9)
                return;

            // True means the marker is 0x80, big-endian; any other byte is read as little-endian.
            bool endianness = (msg[0] == (byte)0x80);
            // Multi-byte fields are read by building a little-endian-ordered copy and calling
            // BitConverter, which gives the sender's value on a little-endian host.
            byte[] length = endianness ? new byte[] { msg[4], msg[3], msg[2], msg[1] } : new byte[] { msg[1], msg[2], msg[3], msg[4] };
            byte[] destAddr = endianness ? new byte[] { msg[6], msg[5] } : new byte[] { msg[5], msg[6] };
            byte[] sourceAddr = endianness ? new byte[] { msg[8], msg[7] } : new byte[] { msg[7], msg[8] };
            uint messageLength = BitConverter.ToUInt32(length, 0);
            ushort dest = BitConverter.ToUInt16(destAddr, 0);
            ushort source = BitConverter.ToUInt16(sourceAddr, 0);
            // The payload is everything after byte 9 of the frame, sized from the actual array,
            // not from the length field.
            byte[] userData = new byte[msg.Length - 9];
            Array.Copy(msg, 9, userData, 0, userData.Length);

            // Source 0x8000 goes to the remote-call parser and 0x8003 to the ELI parser; 0x8002
            // and any other source are dropped.
            switch (source)
            {
                case 0x8000:
                    ParseRemoteCallMessage(hostname, userData, endianness);
                    break;
                case 0x8002:
                    break;
                case 0x8003:
                    ParseELIMessage(hostname, userData, endianness);
                    break;
            }

        }

        /// <summary>
        /// Reads the 20-byte common block every reply starts with, then acts on the command code.
        /// Only code 2 produces output, a log line with the pass ID.
        /// </summary>
        private void ParseRemoteCallMessage(string hostName, byte[] data, bool isBigEndian)
        {
            // Below 20 bytes the common block cannot be read, so nothing is parsed.
            if (data.Length < 20)
                return;

            // Payload offsets: 0-1 command, 2 status, 3 preference, 4-7 ID, 8-11 response address,
            // 12-19 time. Each multi-byte read reverses the bytes when the sender is big-endian.
            ushort cmdCode = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[1], data[0] }, 0) : BitConverter.ToUInt16(new byte[] { data[0], data[1] }, 0);
            byte status = data[2];
            byte respTypePreference = data[3];
            uint ecid = isBigEndian ? BitConverter.ToUInt32(new byte[] { data[7], data[6], data[5], data[4] }, 0) : BitConverter.ToUInt32(new byte[] { data[4], data[5], data[6], data[7] }, 0);
            uint respAddrSap = isBigEndian ? BitConverter.ToUInt32(new byte[] { data[11], data[10], data[9], data[8] }, 0) : BitConverter.ToUInt32(new byte[] { data[8], data[9], data[10], data[11] }, 0);
            long timeStamp = isBigEndian ? BitConverter.ToInt64(new byte[] { data[19], data[18], data[17], data[16], data[15], data[14], data[13], data[12] }, 0) :  BitConverter.ToInt64(new byte[] { data[12], data[13], data[14], data[15], data[16], data[17], data[18], data[19] }, 0);

            // Only codes 1, 2, 102 and 150 have cases; any other code leaves after the common
            // block is read.
            switch (cmdCode)
            {
                case 1:
                    break;
                case 2:
                    {
                        // Code 2 reads up to offset 53, so 54 bytes is the least that avoids an
                        // index error; a shorter payload is skipped.
                        if (data.Length < 54)
                            break;

                        ushort departingTerminalID = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[21], data[20] }, 0) : BitConverter.ToUInt16(new byte[] { data[20], data[21] }, 0);
                        ushort destTerminalID = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[23], data[22] }, 0) : BitConverter.ToUInt16(new byte[] { data[22], data[23] }, 0);
                        byte nearestDepartingTerminalPort = data[24];
                        byte[] passID = new byte[16];
                        Array.Copy(data, 25, passID, 0, passID.Length);
                        byte boardingLoadsPeak = data[41];
                        byte boardingLoadsNoPeak = data[42];
                        byte boardingLoadsSabbath = data[43];
                        byte boardingLoadsMixed = data[44];
                        byte boarding2LoadsPeak = data[45];
                        byte boarding2LoadsNoPeak = data[46];
                        byte boarding2LoadsMixed = data[47];
                        ushort requestID = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[49], data[48] }, 0) : BitConverter.ToUInt16(new byte[] { data[48], data[49] }, 0);
                        byte requestIDValid = data[50];
                        byte directionValid = data[51];
                        byte destFloor = data[52];
                        byte noDirection = data[53];

                        // Formats the 16-byte pass ID at offsets 25-40 as lowercase hex pairs with
                        // spaces; this is the only field from this reply that reaches the log.
                        string pID = string.Empty;
                        foreach (byte b in passID)
                            pID = pID + b.ToString("x2") + " ";
                        Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + hostName + " -  " + pID);
                            
                    }
                    break;
                case 102:
                    {
                        // Codes 102 and 150 carry a 2-byte field at offsets 20-21, so they need 22
                        // bytes.
                        if (data.Length < 22)
                            break;

                        ushort responseStatus = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[21], data[20] }, 0) : BitConverter.ToUInt16(new byte[] { data[20], data[21] }, 0);
                    }
                    break;
                case 150:
                    {
                        if (data.Length < 22)
                            break;

                        ushort openStatus = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[21], data[20] }, 0) : BitConverter.ToUInt16(new byte[] { data[20], data[21] }, 0);
                    }
                    break;
            }
        }

        /// <summary>
        /// Reads the same 20-byte common block as the remote-call parser. Only command code 150
        /// leads to output, a log line naming the response code.
        /// </summary>
        private void ParseELIMessage(string hostName, byte[] data, bool isBigEndian)
        {
            if (data.Length < 20)
                return;

            ushort cmdCode = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[1], data[0] }, 0) : BitConverter.ToUInt16(new byte[] { data[0], data[1] }, 0);
            byte status = data[2];
            byte respTypePreference = data[3];
            uint ecid = isBigEndian ? BitConverter.ToUInt32(new byte[] { data[7], data[6], data[5], data[4] }, 0) : BitConverter.ToUInt32(new byte[] { data[4], data[5], data[6], data[7] }, 0);
            uint respAddrSap = isBigEndian ? BitConverter.ToUInt32(new byte[] { data[11], data[10], data[9], data[8] }, 0) : BitConverter.ToUInt32(new byte[] { data[8], data[9], data[10], data[11] }, 0);
            long timeStamp = isBigEndian ? BitConverter.ToInt64(new byte[] { data[19], data[18], data[17], data[16], data[15], data[14], data[13], data[12] }, 0) : BitConverter.ToInt64(new byte[] { data[12], data[13], data[14], data[15], data[16], data[17], data[18], data[19] }, 0);
            // Codes 102 and 150 both read the 2-byte field at offsets 20-21 and need at least 22
            // bytes; other codes are ignored.
            switch (cmdCode)
            {
                case 102:
                    {
                        if (data.Length < 22)
                            break;

                        ushort openStatus = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[21], data[20] }, 0) : BitConverter.ToUInt16(new byte[] { data[20], data[21] }, 0);
                    }
                    break;
                case 150:
                {
                    if (data.Length < 22)
                        break;

                    ushort status2 = isBigEndian ? BitConverter.ToUInt16(new byte[] { data[21], data[20] }, 0) : BitConverter.ToUInt16(new byte[] { data[20], data[21] }, 0);
                    // Casting does not check the value; a code that ELIResponseCode does not
                    // define is logged by ToString as its number, not a name.
                    ELIResponseCode responseCode = (ELIResponseCode)status2;
                    Logger.Instance.LoggerWriteLine(ISLoggingLevel.Communication, DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff") + " - Controller " + ControllerID.ToString() + " - Address - " + hostName + " -  " + responseCode.ToString());
                }
                break;
            }
        }

        /// <summary>
        /// Shared by all four links; the sender socket's host and port identify which link came up
        /// in the PO001 event.
        /// </summary>
        private void SocketConnected(object sender)
        {
            ISSocket socket = (ISSocket)sender;
            ControllerOnlineMessage(socket.HostName, socket.Port);
        }

        /// <summary>
        /// Fires for any link independently, so losing a secondary link also raises PO003 while the
        /// primary stays up.
        /// </summary>
        private void SocketDisconnected(object sender)
        {
            ISSocket socket = (ISSocket)sender;
            ControllerOfflineMessage(socket.HostName, socket.Port);
        }

        /// <summary>
        /// Builds a global mask frame of type 1 with one 4-byte entry per floor. Entries hold only
        /// direction bits, no floor number, so a floor is identified by its position in the list.
        /// </summary>
        private byte[] GenerateGlobalMaskDOP(ACSState state, List<VELDADEXFloor> floors)
        {
            List<byte> buffer = new List<byte>();
            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // Fixed part is 24 bytes after the 9-byte header: 20 common + state 1 + zero 1 + count
            // 2. For example, 10 floors give 9 + 24 + 40 = 73 bytes.
            uint lengthTotal = (uint)(9 + 24 + (floors.Count * 4));
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            // The fields from here to timeStamp fill the same 20-byte block layout the parsers
            // read: type 2, control 1, state 1, ID 4, second ID 4, time 8.
            ushort maskType = 1;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            // Offline, Online and Both map to 1, 2 and 3; these are the only ACSState values with
            // a case, and each adds one byte.
            switch (state)
            {
                case ACSState.Offline:
                    buffer.Add((byte)0x01);
                    break;
                case ACSState.Online:
                    buffer.Add((byte)0x02);
                    break;
                case ACSState.Both:
                    buffer.Add((byte)0x03);
                    break;
            }
            // A zero byte always follows the state byte; it is counted in the 24-byte fixed part.
            buffer.Add((byte)0x00);
            // The floor count is written as a 2-byte value in host order, ahead of the entries.
            buffer.AddRange(BitConverter.GetBytes((UInt16)floors.Count));

            UInt32 floordop = 0;
            foreach (VELDADEXFloor f in floors)
            {
                // Reset for each floor, so bits never carry over between entries. A floor with
                // DestinationFront and SourceRear set gives 0x01 | 0x10 = 0x11, written as 4
                // bytes.
                floordop = 0;
                if (f.DestinationFront) floordop = floordop | 0x01;
                if (f.DestinationRear) floordop = floordop | 0x02;
                if (f.SourceFront) floordop = floordop | 0x08;
                if (f.SourceRear) floordop = floordop | 0x10;

                buffer.AddRange(BitConverter.GetBytes(floordop));
            }
            return buffer.ToArray();
        }

        /// <summary>
        /// Same frame as the global DOP mask but with type 2, and only the two destination bits go
        /// into each floor entry; the source flags are not encoded.
        /// </summary>
        private byte[] GenerateGlobalMaskCOP(ACSState state, List<VELDADEXFloor> floors)
        {
            List<byte> buffer = new List<byte>();
            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // Same 24-byte fixed part as the DOP variant: 20 common + state + zero + 2-byte count,
            // plus 4 bytes per floor.
            uint lengthTotal = (uint)(9 + 24 + (floors.Count * 4));
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            ushort maskType = 2;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            switch (state)
            {
                case ACSState.Offline:
                    buffer.Add((byte)0x01);
                    break;
                case ACSState.Online:
                    buffer.Add((byte)0x02);
                    break;
                case ACSState.Both:
                    buffer.Add((byte)0x03);
                    break;
            }
            buffer.Add((byte)0x00);
            buffer.AddRange(BitConverter.GetBytes((UInt16)floors.Count));

            UInt32 floordop = 0;
            // Each floor entry can be 0, 1, 2 or 3, depending on the front and rear destination
            // flags.
            foreach (VELDADEXFloor f in floors)
            {
                floordop = 0;
                if (f.DestinationFront) floordop = floordop | 0x01;
                if (f.DestinationRear) floordop = floordop | 0x02;

                buffer.AddRange(BitConverter.GetBytes(floordop));
            }
            return buffer.ToArray();
        }

        /// <summary>
        /// Local mask of type 3 for one DOP: the common block, state, zero, the mask's DOP id and
        /// floor id, then the floor count and one destination-bit entry per floor.
        /// </summary>
        private byte[] GenerateLocalMaskDOP(ACSState state, VELDADEXMask mask)
        {
            List<byte> buffer = new List<byte>();
            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // The fixed part, 27 bytes after the header, covers 20 common + state + zero + DOP id
            // 1 + DOP floor id + 2-byte count. For example, 4 floors give 9 + 27 + 16 = 52 bytes.
            uint lengthTotal = (uint)(9 + 27 + (mask.Floors.Count * 4));
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            ushort maskType = 3;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            switch (state)
            {
                case ACSState.Offline:
                    buffer.Add((byte)0x01);
                    break;
                case ACSState.Online:
                    buffer.Add((byte)0x02);
                    break;
                case ACSState.Both:
                    buffer.Add((byte)0x03);
                    break;
            }
            buffer.Add((byte)0x00);
            // DOPid is added as a single byte, while DOPFloorID goes through BitConverter, so its
            // width depends on its declared type.
            buffer.Add(mask.DOPid);
            buffer.AddRange(BitConverter.GetBytes(mask.DOPFloorID));
            buffer.AddRange(BitConverter.GetBytes((UInt16)mask.Floors.Count));

            UInt32 floordop = 0;
            foreach (VELDADEXFloor f in mask.Floors)
            {
                floordop = 0;
                if (f.DestinationFront) floordop = floordop | 0x01;
                if (f.DestinationRear) floordop = floordop | 0x02;

                buffer.AddRange(BitConverter.GetBytes(floordop));
            }
            return buffer.ToArray();
        }

        /// <summary>
        /// Local mask of type 5 for one elevator: the common block, state, zero, elevator id and
        /// group id as single bytes, the floor count, then one destination-bit entry per floor.
        /// </summary>
        private byte[] GenerateLocalMaskCOP(ACSState state, VELDADEXMask mask)
        {
            List<byte> buffer = new List<byte>();
            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // Fixed part is 26 bytes after the header: 20 common + state 1 + zero 1 + elevator 1 +
            // group 1 + count 2. For example, 3 floors give 9 + 26 + 12 = 47 bytes.
            uint lengthTotal = (uint)(9 + 26 + (mask.Floors.Count * 4));
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            ushort maskType = 5;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            switch (state)
            {
                case ACSState.Offline:
                    buffer.Add((byte)0x01);
                    break;
                case ACSState.Online:
                    buffer.Add((byte)0x02);
                    break;
                case ACSState.Both:
                    buffer.Add((byte)0x03);
                    break;
            }
            buffer.Add((byte)0x00);
            // Elevator and group ids are appended as bytes, without the state-to-zero ordering
            // change the grant frames use; they follow the zero byte directly.
            buffer.Add(mask.ElevatorID);
            buffer.Add(mask.ElevatorGroupID);
            buffer.AddRange(BitConverter.GetBytes((UInt16)mask.Floors.Count));

            UInt32 floordop = 0;
            foreach (VELDADEXFloor f in mask.Floors)
            {
                floordop = 0;
                if (f.DestinationFront) floordop = floordop | 0x01;
                if (f.DestinationRear) floordop = floordop | 0x02;

                buffer.AddRange(BitConverter.GetBytes(floordop));
            }
            return buffer.ToArray();
        }

        /// <summary>
        /// Access-grant frame of type 6 for an elevator: the common block, elevator and group ids,
        /// the open time, a 16-byte pass field, the floor count, then one entry per floor carrying
        /// its floor number.
        /// </summary>
        private byte[] GenerateAccessGrantedCOP(string userID, ushort openTime, VELDADEXMask elevator)
        {
            List<byte> buffer = new List<byte>();
            byte[] pass = new byte[16];

            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // Fixed part is 42 bytes after the header: 20 common + elevator 1 + group 1 + open
            // time 2 + pass 16 + count 2. Unlike the mask frames, no state or zero byte is
            // written.
            uint lengthTotal = (uint)(9 + 42 + (elevator.Floors.Count * 4));
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            ushort maskType = 6;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            // The ids go right after the timestamp; there is no state byte in grant frames.
            buffer.Add(elevator.ElevatorID);
            buffer.Add(elevator.ElevatorGroupID);
            buffer.AddRange(BitConverter.GetBytes(openTime));
            // The pass field is sent as 16 zero bytes; the userID argument is not encoded into it.
            buffer.AddRange(pass);
            buffer.AddRange(BitConverter.GetBytes((UInt16)elevator.Floors.Count));

            // ControlID is reused as the per-floor entry after its header copy has already been
            // written, so the header's second ID stays 0.
            ControlID = 0;
            foreach (VELDADEXFloor f in elevator.Floors)
            {
                // Each entry keeps the floor number in the low bits and puts direction flags in
                // the top byte. For example, floor 5 with front and rear set gives 0x03000005. A
                // FloorID reaching bit 24 would mix with the flags.
                ControlID = f.FloorID;
                if (f.DestinationFront) ControlID = ControlID | 0x01000000;
                if (f.DestinationRear) ControlID = ControlID | 0x02000000;
                buffer.AddRange(BitConverter.GetBytes(ControlID));
            }
            return buffer.ToArray();
        }

        /// <summary>
        /// Access-grant frame of type 4 for a DOP: the same shape as the COP grant, except the DOP
        /// id and DOP floor id replace the elevator and group ids.
        /// </summary>
        private byte[] GenerateAccessGrantedDOP(string userID, ushort openTime, VELDADEXMask dopFloor)
        {
            List<byte> buffer = new List<byte>();
            byte[] pass = new byte[16];

            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // Fixed part is 43 bytes after the header: 20 common + DOP id 1 + DOP floor id + open
            // time 2 + pass 16 + count 2. For example, 2 floors give 9 + 43 + 8 = 60 bytes.
            uint lengthTotal = (uint)(9 + 43 + (dopFloor.Floors.Count * 4));
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            ushort maskType = 4;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            // The DOP id is one byte, and the floor id follows in whatever width BitConverter
            // gives its declared type.
            buffer.Add(dopFloor.DOPid);
            buffer.AddRange(BitConverter.GetBytes(dopFloor.DOPFloorID));
            buffer.AddRange(BitConverter.GetBytes(openTime));
            buffer.AddRange(pass);
            buffer.AddRange(BitConverter.GetBytes((UInt16)dopFloor.Floors.Count));

            ControlID = 0;
            foreach (VELDADEXFloor f in dopFloor.Floors)
            {
                ControlID = f.FloorID;
                if (f.DestinationFront) ControlID = ControlID | 0x01000000;
                if (f.DestinationRear) ControlID = ControlID | 0x02000000;
                buffer.AddRange(BitConverter.GetBytes(ControlID));
            }
            return buffer.ToArray();
        }

        /// <summary>
        /// Builds a fixed-size access-denied frame of type 9 naming one DOP and floor; it carries
        /// no floor list and no pass field.
        /// </summary>
        private byte[] GenerateAccessDenied(byte dopID, UInt16 floorID)
        {
            List<byte> buffer = new List<byte>();

            byte header = BitConverter.IsLittleEndian ? (byte)0x81 : (byte)0x80;
            // 36 bytes = 9 header + 20 common + DOP ID (1) + floor (2) + a 4-byte constant of 1.
            uint lengthTotal = 36;
            ushort destAddress = 0x8002;
            ushort sourceAddress = 0x8003;

            // Like the other ELI frames, it is addressed from 0x8003 to 0x8002 and keeps the same
            // 20-byte common block ahead of its own fields.
            ushort maskType = 9;
            byte maskControl = 1;
            byte state1 = 1;
            uint ExtendedControlID = GenerateMessageID();
            uint ControlID = 0;
            long timeStamp = DateTime.Now.ToFileTime();
            buffer.Add(header);
            buffer.AddRange(BitConverter.GetBytes(lengthTotal));
            buffer.AddRange(BitConverter.GetBytes(destAddress));
            buffer.AddRange(BitConverter.GetBytes(sourceAddress));
            buffer.AddRange(BitConverter.GetBytes(maskType));
            buffer.Add(maskControl);
            buffer.Add(state1);
            buffer.AddRange(BitConverter.GetBytes(ExtendedControlID));
            buffer.AddRange(BitConverter.GetBytes(ControlID));
            buffer.AddRange(BitConverter.GetBytes(timeStamp));
            // The DOP id arrives already narrowed to a byte by ProcessQueues, and the floor id
            // follows as two host-order bytes.
            buffer.Add(dopID);
            buffer.AddRange(BitConverter.GetBytes(floorID));
            // The trailing constant 1 is cast to UInt32 so that exactly four bytes are written,
            // which keeps the frame at the 36 bytes its length field declares.
            buffer.AddRange(BitConverter.GetBytes((UInt32)1));

            return buffer.ToArray();
        }
    }
}
