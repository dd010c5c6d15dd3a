/*
 * Keeps a socket session with a floor-access controller and translates between queued UCommand
 * objects and the controller's framed binary messages. Connect attaches the socket events. When
 * the socket connects a login frame is sent, an accepted login triggers an authentication frame,
 * and a positive authentication result marks the controller Online. The polling pair
 * NeedsProcessQueue and ProcessQueues queues keepalives after idle periods, forces a reconnect
 * when inbound traffic stops, and turns queued card reads and floor maps into frames. DataReceived
 * cuts complete frames out of the receive buffer and ParseStatusMessage turns status topics into
 * events, sharing SwipeData with the outbound card frames so a reply can reuse the controller's
 * transaction number.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text;
using System.Timers;
using UCommon;
using UCommon.Base;
using UCommon.Miscellaneous;
using System.Threading;

namespace MCEDriver
{
    public class MCEController : MCEControllerBase
    {
        /// <summary>
        /// Sent as the 4-byte payload of the authentication frame built by Authenticate.
        /// </summary>
        static readonly int VENDOR_ID = 190;
        static readonly int MAX_SEND_ATTEMPTS = 3;
        /// <summary>
        /// Seconds of outbound silence after which NeedsProcessQueue queues a keepalive command.
        /// </summary>
        static readonly int HEARTBEAT_INTERVAL = 3;

        /// <summary>
        /// The one socket for the session. It is created only in Connect, so NeedsProcessQueue
        /// skips its reconnect logic and returns false while this is still null.
        /// </summary>
        private USocket ElevatorControl;

        private Random TransactionGenerator { get; set; }
        private byte LastCommand { get; set; }
        /// <summary>
        /// Stamped on connection and on every parsed status frame. DateTime.MinValue switches off
        /// the 30 s and 10 s silence checks in NeedsProcessQueue, which is why a forced reconnect
        /// resets it.
        /// </summary>
        private DateTime LastCommunicationFromServer { get; set; } = DateTime.MinValue;
        private DateTime CmdSentTime { get; set; } = DateTime.MinValue;
        /// <summary>
        /// Stamped whenever a frame is handed to the socket. MinValue suppresses heartbeats until
        /// SocketConnected or ProcessQueues sets it again.
        /// </summary>
        private DateTime LastSentMessage { get; set; } = DateTime.MinValue;
        private bool ReadyForCommands { get; set; } = false;
        private bool SentDestinationMap { get; set; } = false;
        internal int NumberFloors { get; set; } = 0;
        private int LastCommandRetryCount { get; set; } = 0;
        /// <summary>
        /// Tracks whether authentication succeeded. ControllerOnlineMessage and
        /// ControllerOfflineMessage test it so the base events fire only when the state actually
        /// changes.
        /// </summary>
        private bool Online { get; set; } = false;
        /// <summary>
        /// Open card swipes, matched by reader, group, landing and side. Topic 62 adds entries,
        /// CardPresented and CredentialPresentedTurnstile reuse or add them, and topic 57 removes
        /// them by transaction number.
        /// </summary>
        private List<CardSwipeData> SwipeData = new List<CardSwipeData>();
        /// <summary>
        /// True from the moment a keepalive is queued until ProcessQueues builds its frame or a
        /// reconnect discards it, so at most one heartbeat is pending at a time.
        /// </summary>
        private bool HeartbeatQueued { get; set; } = false;

        public MCEController()
        {
            Address = "192.168.191.201";
            Port = 4600;
        }

        /// <summary>
        /// Stores the endpoint and the ID used in events and log lines. The socket itself is not
        /// built until Connect runs.
        /// </summary>
        public MCEController(uint controllerID, string address, int port)
        {
            Address = address;
            Port = port;
            ControllerID = controllerID;
            LastCommand = 0x00;
            TransactionGenerator = new Random();
        }

        /// <summary>
        /// Builds a fresh USocket for Address and Port and attaches the connected, disconnected and
        /// data handlers before BeginConnect starts the connection. Any exception is logged, not
        /// thrown, and leaves the previous socket reference replaced or unset.
        /// </summary>
        public override void Connect()
        {
            try
            {
                ElevatorControl = new USocket();
                ElevatorControl.HostName = Address;
                ElevatorControl.Port = Port;
                ElevatorControl.ClearQueueOnDisconnect = true;
                ElevatorControl.ConnectedEvent += SocketConnected;
                ElevatorControl.DisconnectedEvent += SocketDisconnected;
                ElevatorControl.DataAvailable += DataReceived;
                ElevatorControl.BeginConnect();
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// The handlers are detached before Close, so events raised while the socket closes don't
        /// reach this class. Every exception is swallowed, including the one thrown when Connect
        /// never ran and ElevatorControl is null.
        /// </summary>
        public override void Disconnect()
        {
            try
            {
                ElevatorControl.ConnectedEvent -= SocketConnected;
                ElevatorControl.DisconnectedEvent -= SocketDisconnected;
                ElevatorControl.DataAvailable -= DataReceived;
                ElevatorControl.Close();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Polled check that also does housekeeping. It may queue a keepalive and may force a
        /// reconnect. It returns true only when the socket is connected, no drain is running and
        /// the queue holds at least one command.
        /// </summary>
        public override bool NeedsProcessQueue()
        {
            bool result = false;

            // Check if we need to send a heartbeat
            if (LastSentMessage != DateTime.MinValue
                && LastSentMessage.AddSeconds(HEARTBEAT_INTERVAL) < DateTime.Now
                && !HeartbeatQueued)
            {
                // Set before queueing so repeated polls in the same idle period add no second
                // keepalive. For example, with the last frame sent at 10:00:00, a poll at
                // 10:00:03.5 queues one heartbeat and later polls skip until ProcessQueues clears
                // the flag.
                HeartbeatQueued = true;
                // Lets queue a heartbeat
                var hbCommand = new UCommand()
                {
                    ControllerID = ControllerID,
                    CommandType = UCommandType.Keepalive
                };

                QueueCommand(hbCommand);
            }
            
            // Before Connect the socket is null and the result stays false.
            if (ElevatorControl != null)
            {
                // Three reconnect triggers: connected but no status frame for 30 s; connected but
                // not yet Online and silent for 10 s, so a stalled login or authentication is
                // retried sooner; or not connected at all. While LastCommunicationFromServer is
                // MinValue, only the third trigger can fire.
                if ((ElevatorControl.Connected && LastCommunicationFromServer != DateTime.MinValue && LastCommunicationFromServer.AddSeconds(30) < DateTime.Now)
                    || (ElevatorControl.Connected && !Online && LastCommunicationFromServer != DateTime.MinValue && LastCommunicationFromServer.AddSeconds(10) < DateTime.Now)
                    || !ElevatorControl.Connected)
                {

                    // Replacing the queue drops every pending command, including a heartbeat
                    // queued just above, so none of them is sent on the new session.
                    _commandQueue = new ConcurrentQueue<UCommand>();

                    // Need to reconnect. The elevator isn't talking to us
                    ElevatorControl.Reconnect();
                    // Both clocks return to MinValue so neither heartbeat nor silence checks run
                    // until SocketConnected stamps them again. HeartbeatQueued is cleared because
                    // the keepalive it guarded was just discarded.
                    LastSentMessage = DateTime.MinValue;
                    LastCommunicationFromServer = DateTime.MinValue;
                    HeartbeatQueued = false;

                    result = false;
                }
                else
                    result = ElevatorControl.Connected && !ProcessingQueue && _commandQueue.Count > 0;
            }

            return result;
        }

        /// <summary>
        /// Drains the queue, one frame per command. The ProcessingQueue flag stops overlapping
        /// drains, and the finally block always clears it. A command whose type, read type or map
        /// type yields no frame is dequeued and dropped. An exception ends the drain: the failing
        /// command is already dequeued and lost, while later commands stay queued for the next
        /// call.
        /// </summary>
        public override void ProcessQueues()
        {
            if (!ProcessingQueue)
            {
                ProcessingQueue = true;

                try
                {
                    UCommand command = null;

                    while (_commandQueue.Count > 0)
                    {
                        // A failed dequeue returns at once. The return still runs the finally
                        // block, so ProcessingQueue is reset.
                        if (!_commandQueue.TryDequeue(out command))
                            return;

                        byte[] data = null;

                        switch (command.CommandType)
                        {
                            case UCommandType.FloorAccess:
                                {
                                    // These four keys are read with no key check, so a missing one
                                    // throws and ends the drain. The optional keys below fall back
                                    // to 0, false or null.
                                    var type = (int)command.Parameters["ReadType"];
                                    var access = (bool)command.Parameters["AccessGranted"];
                                    var userid = (uint)command.Parameters["UserId"];
                                    var front = (bool)command.Parameters["FrontReader"];
                                    byte floor = command.Parameters.ContainsKey("FloorId") ? (byte)command.Parameters["FloorId"] : (byte)0;
                                    byte reader = command.Parameters.ContainsKey("ReaderId") ? (byte)command.Parameters["ReaderId"] : (byte)0;
                                    byte group = command.Parameters.ContainsKey("GroupId") ? (byte)command.Parameters["GroupId"] : (byte)0;
                                    var floors = command.Parameters.ContainsKey("Floors") ? (List<ElevatorFloor>)command.Parameters["Floors"]: null;
                                    var dest = command.Parameters.ContainsKey("DestinationFloor") ? (byte)command.Parameters["DestinationFloor"] : (byte)0;
                                    var destFront = command.Parameters.ContainsKey("DestinationFront") ? (bool)command.Parameters["DestinationFront"] : false;
                                    var userFlags = command.Parameters.ContainsKey("UserFlags") ? (byte)command.Parameters["UserFlags"] : (byte)0;

                                    // Groups 1 to 8 are encoded as group × 8, for example group 3
                                    // → 0x18 and group 8 → 0x40. Every other value, including 0,
                                    // stays 0x00. Topic 62 in ParseStatusMessage maps these same
                                    // values back, so stored swipes and outbound frames compare
                                    // the same encoded group.
                                    byte groupNum = 0x00;
                                    switch (group)
                                    {
                                        case 1:
                                            groupNum = 0x08;
                                            break;
                                        case 2:
                                            groupNum = 0x10;
                                            break;
                                        case 3:
                                            groupNum = 0x18;
                                            break;
                                        case 4:
                                            groupNum = 0x20;
                                            break;
                                        case 5:
                                            groupNum = 0x28;
                                            break;
                                        case 6:
                                            groupNum = 0x30;
                                            break;
                                        case 7:
                                            groupNum = 0x38;
                                            break;
                                        case 8:
                                            groupNum = 0x40;
                                            break;
                                    }

                                    // ReadType 1 builds the turnstile frame, and 2 or 3 build the
                                    // floor-mask frame used for floor and car reads. Any other
                                    // value leaves data null, so the command is dropped unsent.
                                    switch (type)
                                    {
                                        // Credential Presented Turnstile
                                        case 0x01:
                                            {
                                                data = CredentialPresentedTurnstile(groupNum, floor, reader, front, access, userid, userFlags, dest, destFront);

                                                Logger.Info(string.Format("ControllerID:{0} - Sending Credential Presented to turnstile: {1}", ControllerID, UConverter.ByteArrayToHexString(data)));
                                            }
                                            break;

                                        // Credential presented at floor or in car
                                        case 0x02:
                                        case 0x03:
                                            {
                                                data = CardPresented(groupNum, floor, reader, front, access, userid, floors);

                                                Logger.Info(string.Format("ControllerID:{0} - Sending Credential Presented {1}: {2}", ControllerID, type == 0x02 ? "Floor" : "Car", UConverter.ByteArrayToHexString(data)));
                                            }
                                            break;
                                    }
                                }
                                break;

                            case UCommandType.SendFloorMap:
                                {
                                    // Both keys are required. A missing one throws and ends the
                                    // drain.
                                    var floors = (List<ElevatorFloor>)command.Parameters["FloorMap"];
                                    var mapType = (MCEMapType)command.Parameters["MapType"];

                                    // A MapType outside these three cases leaves data null, so
                                    // nothing is sent.
                                    switch (mapType)
                                    {
                                        case MCEMapType.Destination:
                                            data = GenerateDestinationMap(floors);
                                            Logger.Info(string.Format("ControllerID:{0} - Sending Destination Map: {1}", ControllerID, UConverter.ByteArrayToHexString(data)));
                                            break;

                                        case MCEMapType.Source:
                                            data = GenerateSourceMap(floors);
                                            Logger.Info(string.Format("ControllerID:{0} - Sending Source Map: {1}", ControllerID, UConverter.ByteArrayToHexString(data)));
                                            break;

                                        case MCEMapType.Lock:
                                            data = GenerateLockMap(floors);
                                            Logger.Info(string.Format("ControllerID:{0} - Sending Lock Map: {1}", ControllerID, UConverter.ByteArrayToHexString(data)));
                                            break;
                                    }
                                }
                                break;

                            case UCommandType.Keepalive:
                                {
                                    data = GenerateHeartbeat();

                                    Logger.Trace(string.Format("ControllerID:{0} - Sending Heartbeat: {1}", ControllerID, UConverter.ByteArrayToHexString(data)));
                                    // Cleared when the frame is built, so NeedsProcessQueue can
                                    // queue the next keepalive only once this one is on its way.
                                    HeartbeatQueued = false;
                                }
                                break;
                        }

                        if (data != null)
                        {
                            // Only frames handed to the socket restart the heartbeat timer, so a
                            // dropped command doesn't delay the next keepalive.
                            LastSentMessage = DateTime.Now;
                            ElevatorControl.Enqueue(data);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error(ex, "Controller " + ControllerID.ToString(), "ProcessQueues()");
                }
                finally
                {
                    ProcessingQueue = false;
                }
            }
        }

        protected override void ResendCommand()
        {
        }

        protected override void SendCommand(UCommand cmd)
        {
        }

        /// <summary>
        /// Socket data handler. It copies the receive buffer, tries each start byte 0x42 as a
        /// frame, passes every complete frame to ParseMessage, then trims the buffer up to the end
        /// of the last complete frame. An incomplete trailing frame stays buffered until later data
        /// completes it.
        /// </summary>
        private void DataReceived(object sender, EventArgs e)
        {
            var device = sender as USocket;
            if (device != null)
            {
                try
                {
                    // ProcessingData is a per-socket flag. If a parse is already running, this
                    // call does nothing and the new bytes wait in the buffer for a later event.
                    if (!device.ProcessingData)
                    {
                        // We don't want to process twice. Indicate that
                        // we've began doing data processing.
                        device.ProcessingData = true;

                        // Copy incoming data to a new array.
                        var bytes = device.ReceivedDataBuffer.ToArray();

                        // Markers for indicating parts of messages are being analyzed
                        int startIndex = -1;
                        int endIndex = -1;
                        int lastProcessedByte = -1;

                        // If there is enough bytes, go and process them
                        for (int i = 0; i < bytes.Length; i++)
                        {
                            // Every 0x42 is a candidate start. FindEndOfMessage rejects candidates
                            // whose header bytes don't match, which lets junk between frames pass.
                            // After a frame is found, the scan carries on from the next byte, not
                            // from the frame's end.
                            if (bytes[i] == 0x42)
                            {
                                startIndex = i;
                                endIndex = FindEndOfMessage(bytes, startIndex);

                                if (endIndex > startIndex)
                                {
                                    // The copy covers both markers. For example, start 3 and end
                                    // 22 give a 20-byte frame.
                                    byte[] msgBytes = new byte[endIndex - startIndex + 1];
                                    Array.Copy(bytes, startIndex, msgBytes, 0, endIndex - startIndex + 1);

                                    Logger.Debug("Message Being Processed : {0}", UConverter.ByteArrayToHexString(msgBytes));
                                    ParseMessage(msgBytes);
                                    lastProcessedByte = endIndex;
                                    startIndex = -1;
                                    endIndex = -1;
                                }
                            }
                        }

                        // We are done with the data, remove it from the buffer.
                        if (lastProcessedByte > 0)
                        {
                            // Removes everything up to and including the end marker of the last
                            // complete frame, junk before it included. Later bytes stay for the
                            // next call. A frame's end is at least 15 bytes past its start, so the
                            // > 0 test holds whenever a frame was found.
                            device.RemoveFromBuffer(0, lastProcessedByte + 1);
                            Logger.Debug("Buffer After removing Processed Message : {0}", UConverter.ByteArrayToHexString(device.ReceivedDataBuffer.ToArray()));
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error(ex);
                }
                finally
                {
                    // Runs even after an exception, so the next data event can parse again.
                    device.ProcessingData = false;
                }
            }
            return;
        }

        /// <summary>
        /// Frame layout: byte 0 is 0x42; bytes 1–4 hold the payload length; byte 5 is 0x44; byte 6
        /// is the type byte; bytes 7–10 hold the topic; bytes 11–14 hold a UInt32 that the builders
        /// below always write as 0; then come the payload and a closing 0x62. The method returns
        /// the index of the closing byte, or -1 when the frame is not valid or not yet complete.
        /// </summary>
        private int FindEndOfMessage(byte[] msg, int startIndex)
        {
            int result = -1;

            try
            {
                // Length doesn't include start and end message.
                // Quickly find the end of the message and then
                // return true if we actually received a full message.
                // This is somewhat difficult due to the junk that actually
                // comes across with messages from the device.
                UInt32 len = 0;

                // Not enough bytes to read entire length field
                if (msg.Length < startIndex + 15)
                    return -1;

                // BitConverter reads the length in machine byte order, the same way every builder
                // here writes it. The length counts only the payload between the 15-byte header
                // and the end marker.
                len = (BitConverter.ToUInt32(msg, startIndex + 1));

                // Byte 5 must be 0x44 and byte 6 one of five accepted type bytes. Otherwise this
                // 0x42 is not treated as a frame start.
                if (msg[startIndex + 5] != 0x44)
                    return -1;

                if (msg[startIndex + 6] != 0x43
                    && msg[startIndex + 6] != 0x53
                    && msg[startIndex + 6] != 0x4D
                    && msg[startIndex + 6] != 0x4F
                    && msg[startIndex + 6] != 0x49)
                    return -1;

                // Example: len 4 puts the end marker at startIndex + 19, a 20-byte frame like the
                // one GenerateHeartbeat builds. If the payload hasn't fully arrived, the result
                // stays -1. An index one past the buffer throws into the empty catch, which also
                // yields -1.
                if (msg.Length >= startIndex + 15 + len && msg[startIndex + 15 + len] == 0x62)
                {
                    result = startIndex + 15 + (int)len;
                }

            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Both clocks are stamped here. That starts the 10 s window in which the controller must
        /// reach Online, and the 3 s heartbeat timer.
        /// </summary>
        private void SocketConnected(object sender, EventArgs e)
        {
            // Send LOGIN command
            LastCommunicationFromServer = DateTime.Now;
            LastSentMessage = DateTime.Now;
            // The login frame goes straight to the socket rather than through the command queue,
            // which NeedsProcessQueue can replace.
            var cmdBytes = GenerateLoginCommand();

            // Don't want to have to do reconnect logic manually
            ElevatorControl.Enqueue(cmdBytes);
        }

        /// <summary>
        /// Raises the offline event, which fires only if the controller was Online, then asks the
        /// socket to reconnect. SocketConnected logs in again once the connection is back.
        /// </summary>
        private void SocketDisconnected(object sender, EventArgs e)
        {
            var socket = sender as USocket;
            if (socket != null)
            {
                ControllerOfflineMessage();
                socket.Reconnect();
            }
        }

        /// <summary>
        /// Login frame: type 0x43, topic 1, and a payload of the ASCII text "9999" plus a 0x00
        /// byte, which matches the length field of 5. The controller answers with status topic 1
        /// (accepted) or 0 (rejected).
        /// </summary>
        private byte[] GenerateLoginCommand()
        {
            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)5));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)1));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(Encoding.ASCII.GetBytes("9999"));
            msg.Add(0x00);
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// Sent when status topic 1 arrives. Topic 2 with VENDOR_ID as a 4-byte payload, hence
        /// length 4. The reply is status topic 2, whose first payload byte reports the result.
        /// </summary>
        protected byte[] Authenticate()
        {
            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)4));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)2));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(BitConverter.GetBytes(VENDOR_ID));
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// Source map on topic 2029. The payload is a UInt32 of 1, a 0x00, then 16 front-mask bytes
        /// and 16 rear-mask bytes: 4 + 1 + 32 = 37.
        /// </summary>
        protected byte[] GenerateSourceMap(List<ElevatorFloor> floors)
        {
            byte[] fFloors = new byte[16];
            byte[] rFloors = new byte[16];

            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)37));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)2029));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(BitConverter.GetBytes((UInt32)1));
            msg.Add(0x00);
            foreach (var floor in floors)
            {
                // Floors are 1-based bits. Floor 10 gives index 1 and offset 1, so byte 1 gets
                // 0x02. Sixteen bytes cover floors 1 to 128; a FloorNumber outside that range
                // indexes outside the arrays and throws.
                int index = (floor.FloorNumber - 1) / 8;
                int offset = (floor.FloorNumber - 1) % 8;

                if (floor.Front)
                    fFloors[index] = (byte)(fFloors[index] | (1 << offset));
                if (floor.Rear)
                    rFloors[index] = (byte)(rFloors[index] | (1 << offset));
            }

            msg.AddRange(fFloors);
            msg.AddRange(rFloors);
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// Same layout and bit packing as GenerateSourceMap. Only the topic (2025) and the leading
        /// UInt32 (2) differ.
        /// </summary>
        protected byte[] GenerateDestinationMap(List<ElevatorFloor> floors)
        {
            byte[] fFloors = new byte[16];
            byte[] rFloors = new byte[16];

            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)37));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)2025));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(BitConverter.GetBytes((UInt32)2));
            msg.Add(0x00);
            foreach (var floor in floors)
            {
                int index = (floor.FloorNumber - 1) / 8;
                int offset = (floor.FloorNumber - 1) % 8;

                if (floor.Front)
                    fFloors[index] = (byte)(fFloors[index] | (1 << offset));
                if (floor.Rear)
                    rFloors[index] = (byte)(rFloors[index] | (1 << offset));
            }

            msg.AddRange(fFloors);
            msg.AddRange(rFloors);
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// The only builder that uses type byte 0x53, the same type the controller's status frames
        /// carry. Topic 5 with 4 zero payload bytes gives a 20-byte frame. Status topic 5 from the
        /// controller is only logged.
        /// </summary>
        protected byte[] GenerateHeartbeat()
        {
            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)4));
            msg.Add(0x44);
            msg.Add(0x53);
            msg.AddRange(BitConverter.GetBytes((UInt32)0x05));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// Lock map on topic 2032. Only one selector byte (0x03) comes before the 32 mask bytes,
        /// so the frame is 33 payload bytes.
        /// </summary>
        protected byte[] GenerateLockMap(List<ElevatorFloor> floors)
        {
            byte[] fFloors = new byte[16];
            byte[] rFloors = new byte[16];

            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)33));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)2032));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.Add(0x03);
            // Same 1-based packing as the other maps. Both the front and the rear masks are always
            // sent, even when empty.
            foreach (var floor in floors)
            {
                int index = (floor.FloorNumber - 1) / 8;
                int offset = (floor.FloorNumber - 1) % 8;

                if (floor.Front)
                    fFloors[index] = (byte)(fFloors[index] | (1 << offset));
                if (floor.Rear)
                    rFloors[index] = (byte)(rFloors[index] | (1 << offset));
            }

            msg.AddRange(fFloors);
            msg.AddRange(rFloors);
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// Enqueues under _commandListLock and logs the new count. NeedsProcessQueue uses this for
        /// keepalives, and other classes in the assembly can queue FloorAccess or SendFloorMap
        /// commands the same way.
        /// </summary>
        internal void QueueCommand(UCommand cmd)
        {
            try
            {
                lock (_commandListLock)
                {
                    _commandQueue.Enqueue(cmd);
                    Logger.Debug("Command Queued - {0} - Command Count: {1}", Address, _commandQueue.Count);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Builds the topic 2024 frame for a floor or car read. First it looks for the newest swipe
        /// record with the same reader, encoded group, landing and side, so the frame carries the
        /// transaction number the controller reported for that swipe.
        /// </summary>
        private byte[] CardPresented(byte groupId, byte floor, byte readerId, bool isFront, bool isValidRead, uint userId, List<ElevatorFloor> floors)
        {
            // Lets go through transaction data and see what it's associated with.
            // If we didn't find a transaction with a higher verbosity, we need 
            // to just log the event normally.
            var cardInfo = SwipeData.LastOrDefault(x => x.ReaderId == readerId
                && x.GroupId == groupId
                && x.LandingId == floor
                && x.Side == (byte)(isFront ? 0 : 1));

            // Did we find data about this request
            uint txNo = userId;
            // Example: topic 62 stored transaction 0x1234 for reader 2, group 0x08, landing 5,
            // front. A matching read then sends 0x1234 instead of the user ID, records the user ID
            // on the entry and removes older duplicates. The entry itself stays until topic 57
            // arrives.
            if (cardInfo != null)
            {
                cardInfo.CardNum = userId;
                txNo = cardInfo.TransactionId;
                SwipeData.RemoveAll(x => x != cardInfo
                    && x.ReaderId == readerId
                    && x.GroupId == groupId
                    && x.LandingId == floor
                    && x.Side == (byte)(isFront ? 0 : 1));
            }
            else
            {
                // With no prior swipe, the user ID doubles as the transaction number. A record is
                // still stored, so a later travel-data reply carrying that number can remove it.
                cardInfo = new CardSwipeData()
                {
                    TransactionId = userId,
                    ReaderId = readerId,
                    GroupId = groupId,
                    LandingId = floor,
                    Side = (byte)(isFront ? 0 : 1),
                    CardSwipeTime = DateTime.Now
                };

                SwipeData.Add(cardInfo);
            }

            List<byte> msg = new List<byte>();
            byte[] fFloors = new byte[16];
            byte[] rFloors = new byte[16];

            msg.Add(0x42);
            // Length 41 = 4 transaction bytes + 5 single bytes (group, landing, side, reader,
            // granted) + 32 mask bytes.
            msg.AddRange(BitConverter.GetBytes((UInt32)41));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)2024));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(BitConverter.GetBytes(txNo));
            msg.Add(groupId);
            msg.Add(floor);
            // Side is 0 for front and 1 for rear, the same encoding stored in CardSwipeData and
            // matched above.
            msg.Add((byte)(isFront ? 0 : 1));
            msg.Add(readerId);
            msg.Add((byte)(isValidRead ? 1 : 0));

            // Build Floors this Access Applies to
            foreach (var f in floors)
            {
                int index = (f.FloorNumber - 1) / 8;
                int offset = (f.FloorNumber - 1) % 8;

                if (f.Front)
                    fFloors[index] = (byte)(fFloors[index] | (1 << offset));
                if (f.Rear)
                    rFloors[index] = (byte)(rFloors[index] | (1 << offset));
            }

            msg.AddRange(fFloors);
            msg.AddRange(rFloors);
            msg.Add(0x62);

            var data = msg.ToArray();

            return data;
        }

        /// <summary>
        /// Turnstile variant on topic 2028. It uses the same swipe matching and transaction reuse
        /// as CardPresented, but sends no floor mask. The payload is 4 transaction bytes, the same
        /// five single bytes, then destination, destination side and user flags: 12 bytes.
        /// </summary>
        private byte[] CredentialPresentedTurnstile(byte groupId, byte floor, byte readerId, bool isFront, bool isValidRead, uint userId, byte userFlags, byte destination, bool destinationFront)
        {
            // Lets go through transaction data and see what it's associated with.
            // If we didn't find a transaction with a higher verbosity, we need 
            // to just log the event normally.
            var cardInfo = SwipeData.LastOrDefault(x => x.ReaderId == readerId
                && x.GroupId == groupId
                && x.LandingId == floor
                && x.Side == (byte)(isFront ? 0 : 1));

            // Did we find data about this request
            uint txNo = userId;
            if (cardInfo != null)
            {
                cardInfo.CardNum = userId;
                txNo = cardInfo.TransactionId;
                SwipeData.RemoveAll(x => x != cardInfo
                    && x.ReaderId == readerId
                    && x.GroupId == groupId
                    && x.LandingId == floor
                    && x.Side == (byte)(isFront ? 0 : 1));
            }
            else
            {
                cardInfo = new CardSwipeData()
                {
                    TransactionId = userId,
                    ReaderId = readerId,
                    GroupId = groupId,
                    LandingId = floor,
                    Side = (byte)(isFront ? 0 : 1),
                    CardSwipeTime = DateTime.Now
                };

                SwipeData.Add(cardInfo);
            }

            List<byte> msg = new List<byte>();

            msg.Add(0x42);
            msg.AddRange(BitConverter.GetBytes((UInt32)12));
            msg.Add(0x44);
            msg.Add(0x43);
            msg.AddRange(BitConverter.GetBytes((UInt32)2028));
            msg.AddRange(BitConverter.GetBytes((UInt32)0));
            msg.AddRange(BitConverter.GetBytes(txNo));
            msg.Add(groupId);
            msg.Add(floor);
            msg.Add((byte)(isFront ? 0 : 1));
            msg.Add(readerId);
            msg.Add((byte)(isValidRead ? 1 : 0));
            msg.Add(destination);
            msg.Add((byte)(destinationFront ? 1 : 0));
            msg.Add(userFlags);
            msg.Add(0x62);

            return msg.ToArray();
        }

        /// <summary>
        /// Raises the base online event only on the change from offline to online. Repeated
        /// authentication results don't repeat it.
        /// </summary>
        protected override void ControllerOnlineMessage()
        {
            if (!Online)
            {
                Online = true;
                base.ControllerOnlineMessage();
            }
        }

        /// <summary>
        /// Only clears Online and raises the base offline event if the controller was Online. A
        /// disconnect before authentication raises nothing.
        /// </summary>
        protected override void ControllerOfflineMessage()
        {
            if (Online)
            {
                Online = false;
                base.ControllerOfflineMessage();
            }
        }

        /// <summary>
        /// Used when login or authentication fails. It clears Online without the base offline
        /// event, then raises a System-source event carrying the ID, address and time but no
        /// EventCode.
        /// </summary>
        protected void ControllerNoComms()
        {
            Online = false;
            var eventSent = new UEventArgs();
            eventSent.ControllerID = ControllerID;
            eventSent.IPAddress = Address;
            eventSent.EventTime = DateTime.Now;
            eventSent.Source = UCommon.EventSource.System;
            OnEventAvailable(eventSent);
        }

        /// <summary>
        /// Byte 6 is the type byte. Only status frames (0x53) are parsed; frames with the other
        /// accepted type bytes are dropped after framing.
        /// </summary>
        private void ParseMessage(byte[] msg)
        {
            try
            {
                switch (msg[6])
                {
                    case 0x53: // Status
                        ParseStatusMessage(msg);
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        private void ParseStatusMessage(byte[] msg)
        {
            try
            {
                UInt32 topic = 0;
                // The topic sits at bytes 7–10. Every status frame, whatever its topic, refreshes
                // LastCommunicationFromServer, which keeps NeedsProcessQueue from forcing a
                // reconnect.
                topic = BitConverter.ToUInt32(msg, 7);
                LastCommunicationFromServer = DateTime.Now;

                switch (topic)
                {
                    case 0: // Registration denied
                        Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - Login rejected", ControllerID));
                        // Disconnect detaches the handlers and closes the socket after the login
                        // is rejected.
                        ControllerNoComms();
                        Disconnect();
                        break;

                    case 1: // Registration Accepted
                        Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - Login accepted", ControllerID));
                        var authString = Authenticate();
                        ElevatorControl.Enqueue(authString);
                        break;

                    case 2: // Authentication Result
                        {
                            // Byte 15 is the first payload byte. Zero means authentication failed:
                            // Online stays false, so the 10-second rule in NeedsProcessQueue later
                            // forces a reconnect.
                            if (msg[15] == 0)
                            {
                                Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - Could Not Authenticate received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));
                                ControllerNoComms();
                            }
                            else
                            {
                                Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - Authentication received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));

                                ControllerOnlineMessage();
                            }
                        }
                        break;

                    case 5: // Heartbeat
                        Logger.Trace(string.Format("ControllerID:{0} - ParseStatusMessage() - Heartbeat received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));
                        break;

                    case 32:
                        break;

                    case 33:
                        break;

                    // Travel Data
                    case 57:
                        {
                            Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - travel data received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));

                            // The travel payload starts at byte 15: bytes 0–3 hold the transaction
                            // number, byte 4 is not read, then come the in-car button, source
                            // floor, source side, destination floor and destination side.
                            byte[] travelData = new byte[10];
                            Array.Copy(msg, 15, travelData, 0, 10);
                            UInt32 txNo = BitConverter.ToUInt32(travelData, 0);
                            var inCarBtn = travelData[5];
                            var srcFloor = travelData[6];
                            var srcSide = travelData[7];
                            var destFloor = travelData[8];
                            var destSide = travelData[9];

                            // The number can be a topic-62 transaction or a user ID stored by
                            // CardPresented, so either kind of swipe record is cleared here.
                            var cardInfo = SwipeData.FirstOrDefault(x => x.TransactionId == txNo);
                            if (cardInfo != null)
                                SwipeData.Remove(cardInfo);

                            UEventArgs e = new UEventArgs();
                            e.EventTime = DateTime.Now;
                            e.ControllerID = ControllerID;
                            // Values 0 to 3 choose EC010 to EC013 with the same floor and side
                            // texts. A side byte of 0 reads as Front and any other as Rear. Other
                            // values raise no event.
                            switch (inCarBtn)
                            {
                                case 0: // Call dispatched to elevator
                                    e.EventCode = "EC010";
                                    e.Data1 = string.Format("Destination Floor : {0} - Destination Side : {1}", destFloor, destSide == 0x00 ? "Front" : "Rear");
                                    e.Data2 = string.Format("Source Floor : {0} - Source Side : {1}", srcFloor, srcSide == 0x00 ? "Front" : "Rear");
                                    break;
                                case 1: // Call dispatched to floor
                                    e.EventCode = "EC011";
                                    e.Data1 = string.Format("Destination Floor : {0} - Destination Side : {1}", destFloor, destSide == 0x00 ? "Front" : "Rear");
                                    e.Data2 = string.Format("Source Floor : {0} - Source Side : {1}", srcFloor, srcSide == 0x00 ? "Front" : "Rear");
                                    break;
                                case 2:
                                    e.EventCode = "EC012";
                                    e.Data1 = string.Format("Destination Floor : {0} - Destination Side : {1}", destFloor, destSide == 0x00 ? "Front" : "Rear");
                                    e.Data2 = string.Format("Source Floor : {0} - Source Side : {1}", srcFloor, srcSide == 0x00 ? "Front" : "Rear");
                                    break;
                                case 3:
                                    e.EventCode = "EC013";
                                    e.Data1 = string.Format("Destination Floor : {0} - Destination Side : {1}", destFloor, destSide == 0x00 ? "Front" : "Rear");
                                    e.Data2 = string.Format("Source Floor : {0} - Source Side : {1}", srcFloor, srcSide == 0x00 ? "Front" : "Rear");
                                    break;
                                default:
                                    e = null;
                                    break;
                            }
                            if (e != null)
                                OnEventAvailable(e);
                        }
                        break;

                    // Building Configuration
                    case 58:
                        Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - building map status received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));
                        break;

                    case 59:
                        break;

                    case 61:
                        break;

                    case 62: //Card Data
                        {
                            Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - card data received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));

                            byte[] cardData = new byte[25];
                            // The card payload starts at byte 15: bytes 0–3 hold the transaction
                            // number, then group, landing, side and reader, then a bit count and
                            // 16 bytes of card bits.
                            Array.Copy(msg, 15, cardData, 0, 25);
                            UInt32 txNo = BitConverter.ToUInt32(cardData, 0);
                            var group = cardData[4];
                            var floor = cardData[5];
                            var side = cardData[6];
                            var reader = cardData[7];
                            var numBits = cardData[8];
                            byte[] bits = new byte[16];
                            Array.Copy(cardData, 9, bits, 0, 16);
                            var data = UConverter.ByteArrayToBinaryString(bits);
                            // Keeps the first numBits characters of the bit string as the card
                            // number, for example the first 26 for a 26-bit card. A count past the
                            // string's end throws, and the catch below logs it.
                            string cardNum = data.Substring(0, numBits);

                            var cardInfo = new CardSwipeData()
                            {
                                TransactionId = txNo,
                                ReaderId = reader,
                                GroupId = group,
                                LandingId = floor,
                                Side = side,
                                CardSwipeTime = DateTime.Now
                            };

                            // Stored so a FloorAccess command for the same reader, group, landing
                            // and side sends back this transaction number.
                            SwipeData.Add(cardInfo);

                            UEventArgs cardEvent = new UEventArgs();
                            cardEvent.EventCode = "EC001";
                            cardEvent.EventTime = DateTime.Now;
                            cardEvent.ControllerID = ControllerID;
                            cardEvent.DeviceID = reader;
                            cardEvent.Data1 = cardNum;
                            string finalGroup = "";
                            // Reverses the group encoding used in ProcessQueues: 0 → "0", 24 →
                            // "3", 64 → "8". Any other value leaves the GroupId text empty.
                            switch (group)
                            {
                                case 0:
                                    finalGroup = "0";
                                    break;
                                case 8:
                                    finalGroup = "1";
                                    break;
                                case 16:
                                    finalGroup = "2";
                                    break;
                                case 24:
                                    finalGroup = "3";
                                    break;
                                case 32:
                                    finalGroup = "4";
                                    break;
                                case 40:
                                    finalGroup = "5";
                                    break;
                                case 48:
                                    finalGroup = "6";
                                    break;
                                case 56:
                                    finalGroup = "7";
                                    break;
                                case 64:
                                    finalGroup = "8";
                                    break;
                            }
                            cardEvent.ExtraData.Add("ReaderId", reader.ToString());
                            cardEvent.ExtraData.Add("FloorId", floor.ToString());
                            cardEvent.ExtraData.Add("Side", side.ToString());
                            cardEvent.ExtraData.Add("GroupId", finalGroup);
                            OnEventAvailable(cardEvent);
                        }
                        break;

                    case 63:
                        Logger.Info(string.Format("ControllerID:{0} - ParseStatusMessage() - building lock map status received - {1}", ControllerID, UConverter.ByteArrayToHexString(msg)));
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
            }
        }
    }
}
