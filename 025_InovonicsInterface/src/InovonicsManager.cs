/*
 * Runs Inovonics serial receivers: a singleton manager keyed by controller ID creates one gateway
 * per COM port, connects it and forwards every gateway event to its own EventAvailable
 * subscribers. Each gateway opens its port at 9600 baud, 8 data bits, no parity and one stop bit,
 * and appends incoming bytes to a buffer shared by the DataReceived handler and a polling thread.
 * About every 100 ms that thread cuts one framed packet from the buffer, checks its additive
 * checksum and turns temperature packets into pipe-delimited result strings. An opened connect and
 * every disconnect also raise a controller message.
 */
using IS2000Common;
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Threading;

namespace InovonicsInterface
{
    public class InovonicsManager
    {
        /// <summary>
        /// Gateways keyed by controller ID; AddController and Stop change it under _controllerLock.
        /// </summary>
        private Dictionary<uint, InovonicsSerialGateway> _controllers;
        private readonly object _controllerLock = new object();
        
        public delegate void ISEventHandler(object sender, ISMessageArgs e);
        public event ISEventHandler EventAvailable;

        /// <summary>
        /// Set by Start; Stop leaves it unchanged.
        /// </summary>
        public bool running = false;

        // singleton implementation
        private static readonly InovonicsManager _instance = new InovonicsManager();
        public static InovonicsManager Instance { get { return _instance; } }

        private InovonicsManager() {
            _controllers = new Dictionary<uint, InovonicsSerialGateway>();
        }

        public void Start() {
            running = true;
        }

        /// <summary>
        /// Each Disconnect raises its own controller event through HandleEvent before the
        /// dictionary is cleared.
        /// </summary>
        public void Stop() {
            lock(_controllerLock){
                foreach (InovonicsSerialGateway isg in _controllers.Values)
                    isg.Disconnect();

                _controllers.Clear();
            }
        }

        /// <summary>
        /// Returns true only when the gateway was created and stored. A duplicate controllerID
        /// makes Dictionary.Add throw after Connect has already run; the exception is logged and
        /// false is returned. Errors inside Connect itself are caught there, so a port that fails
        /// to open still counts as added.
        /// </summary>
        public bool AddController(uint controllerID, String comPort) {
            bool rval = false;

            try {
                lock (_controllerLock) {
                    InovonicsSerialGateway isg = new InovonicsSerialGateway(controllerID);
                    isg.Port = comPort;
                    // Subscribing before Connect lets the controller message that Connect raises
                    // reach the manager.
                    isg.EventAvailable += new InovonicsSerialGateway.ISInovonicsEventHandler(HandleEvent);
                    isg.Connect();

                    _controllers.Add(controllerID, isg);

                    rval = true;
                }
            } catch (Exception ex) {
                Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, ex);
            }

            return rval;
        }

        /// <summary>
        /// Returns false for an unknown ID. Disconnect runs before the handler is removed, so its
        /// disconnect message is still forwarded.
        /// </summary>
        public bool RemoveController(uint controllerID) {
            bool rval = false;

            if (_controllers.ContainsKey(controllerID)) {
                InovonicsSerialGateway isg = _controllers[controllerID];
                    
                isg.Disconnect();
                // A new delegate for the same method and target matches the one added in
                // AddController, so this removes that subscription.
                isg.EventAvailable -= new InovonicsSerialGateway.ISInovonicsEventHandler(HandleEvent);

                _controllers.Remove(controllerID);
                rval = true;
            }

            return rval;
        }

        /// <summary>
        /// Passes the gateway as sender, so subscribers can tell which controller raised the
        /// message.
        /// </summary>
        public void HandleEvent(Object sender, ISMessageArgs e) {
            EventAvailable(sender, e);
        }
    }

    class InovonicsSerialGateway
    {
        private SerialPort _comPort;
        /// <summary>
        /// Received bytes not yet framed into a packet; guarded by _serialLock.
        /// </summary>
        private List<byte> _serialData;
        private Thread _parserThread;

        public delegate void ISInovonicsEventHandler(object sender, ISMessageArgs e);
        public event ISInovonicsEventHandler EventAvailable;

        private uint _controllerID = 0;
        /// <summary>
        /// Cleared by Disconnect, which ends the DataMonitor loop after its current pass and sleep.
        /// </summary>
        private bool _running = false;

        private String _portName = null;
        public String Port {
            get { return _portName; }
            set { _portName = value; }
        }

        private static readonly int BAUD_RATE = 9600;
        private static readonly int DATA_BITS = 8;
        private static readonly Parity PARITY_TYPE = System.IO.Ports.Parity.None;
        private static readonly System.IO.Ports.StopBits STOP_BITS = System.IO.Ports.StopBits.One;

        private readonly object _serialLock = new object();
        private readonly object _eventQueueLock = new object();


        public InovonicsSerialGateway(uint controllerID) {
            _controllerID = controllerID;
            _serialData = new List<byte>();
        }

        /// <summary>
        /// Does nothing and raises no event when Port is null. Open failures are logged here and
        /// not rethrown, so callers cannot see them.
        /// </summary>
        public void Connect() {
            if (Port != null) {
                _running = true;

                _comPort = new SerialPort(Port);
                _comPort.BaudRate = BAUD_RATE;
                _comPort.DataBits = DATA_BITS;
                _comPort.Parity = PARITY_TYPE;
                _comPort.StopBits = STOP_BITS;
                _comPort.DataReceived += new SerialDataReceivedEventHandler(DataReceived);


                try {
                    _comPort.Open();
                    // The polling thread starts only after Open succeeds, because DataMonitor
                    // reads _comPort on every pass.
                    _parserThread = new Thread(DataMonitor);
                    _parserThread.Start();


                    if (_comPort.IsOpen) {
                        ISMessage isMessage = new ISMessage();
                        isMessage.ControllerID = _controllerID;
                        isMessage.IPAddress = _portName;
                        isMessage.PointType = IS2000Common.Enums.ISPoint.Controller;
                        // Record fields are code, timestamp, controller ID and point type, with
                        // the trailing fields left empty.
                        isMessage.results.Add("event1", "PO001|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER|||");

                        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.DEBUG, "PO001|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER|||");

                        EventAvailable(this, new ISMessageArgs { message = isMessage });
                    }
                } catch (Exception ex) {
                    Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, ex);
                }
            }
        }


        /// <summary>
        /// Raises its controller message even when the port was never opened.
        /// </summary>
        public void Disconnect() {
            _running = false;

            if (_comPort != null) {
                _comPort.DataReceived -= new SerialDataReceivedEventHandler(DataReceived);
                try {
                    _comPort.Close();
                } catch (Exception ex) {
                    Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, ex);
                }
            }

            ISMessage isMessage = new ISMessage();
            isMessage.ControllerID = _controllerID;
            isMessage.IPAddress = _portName;
            isMessage.PointType = IS2000Common.Enums.ISPoint.Controller;
            isMessage.results.Add("event1", "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER|||");

            Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.DEBUG, "PO003|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + _controllerID.ToString() + "|CONTROLLER|||");

            EventAvailable(this, new ISMessageArgs { message = isMessage });
        }

        public void WriteSettings() {
            // GenerateChecksum overwrites the final zero byte: 0x30+5+1+0x30+1 = 103, so 0x67 is
            // sent.
            byte[] settings = { 0x30, 5, 1, 0x30, 1, 0x00 };
                
            GenerateChecksum(settings);
            WriteToSerial(settings);
        }

        public void SetAcceptableDevies() {
            byte[] settings = { 0x30, 8, 4, 192, 255, 255, 255, 255, 0x00 };
        }

        /// <summary>
        /// Holds _serialLock for the whole pass; the nested lock taken in DataReceived is allowed
        /// because C# locks are reentrant on the same thread. At most one packet is extracted per
        /// 100 ms pass.
        /// </summary>
        private void DataMonitor() {
            while (_running) {
                lock (_serialLock) {
                    try {
                        // Mono raises no DataReceived event, so the parser pass also collects what
                        // the port holds.
                        if (_comPort.BytesToRead > 0) DataReceived(_comPort, null);
                        // The length byte counts the bytes after the start token, so a packet
                        // spans packetLength + 1 bytes including token and length.
                        byte packetLength = 0;
                        bool valid = false;

                        byte[] packet = null;


                        // if we have enough data, proceed
                        if (_serialData.Count != 0) {
                            // The loop stops one short of the end so that pos + 1 always indexes a
                            // length byte.
                            int pos = 0;
                            // If no start token has a complete packet buffered, valid stays false
                            // and the buffer is kept until the rest of the packet arrives.
                            for (; (pos < _serialData.Count - 1); pos++) {
                                // Look for Start of Response - Token Response - Token Id
                                if (_serialData[pos] == 0x1C || _serialData[pos] == 0x06 || _serialData[pos] == 0x72) {
                                    // wait for a response packet length
                                    if (_serialData[pos + 1] + 1 + pos <= _serialData.Count) {
                                        // set the length variable
                                        packetLength = _serialData[pos + 1];
                                        valid = true;
                                        break;
                                    }
                                }
                            }

                            // make sure the length is correct
                            if (valid && _serialData.Count >= packetLength + 1) {
                                packet = new byte[packetLength + 1];

                                // copy out the entire packet
                                Array.Copy(_serialData.ToArray(), pos, packet, 0, packetLength + 1);

                                // now remove the item from the serial queue
                                _serialData.RemoveRange(0, pos + packetLength + 1);
                            }
                        }





                        if(packet != null)
                            ParseResponse(packet);
                    } catch (Exception ex) {
                        Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, ex);
                        // Dumps the raw buffer so the bytes that caused the failure can be
                        // inspected.
                        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.ERROR, _serialData.ToArray());
                    }
                }

                Thread.Sleep(100);
            }
        }

        private void HeartBeat() {
            byte[] response = { 0x1F, 0x04, 0x00, 0x00, 0x23 };
            WriteToSerial(response);
        }

        /// <summary>
        /// Taking _serialLock keeps writes from overlapping the polling thread's read and parse
        /// pass.
        /// </summary>
        private void WriteToSerial(byte[] command) {
            try {
                lock (_serialLock) {
                    _comPort.Write(command, 0, command.Length);
                }
            } catch (Exception ex) {
                Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, ex);
            }
        }
        


        /// <summary>
        /// Packets with a bad checksum are dropped without logging. Only the 0x72 case builds a
        /// message; the other cases and unknown first bytes produce nothing.
        /// </summary>
        private void ParseResponse(byte[] response) {
            if (IsChecksumValid(response)) {
                ISMessage isMessage = null;

                switch (response[0]) {
                    case 0x1C:
                        break;

                    case 0x06:
                        // setting acknowledge - ignore
                        break;

                    case 0x15:
                        break;


                    case 0x72:
                        isMessage = ParseTemperaturePacket(response);
                        break;
                }

                if (isMessage != null) {
                    // The event is raised before the results are logged, so a throwing subscriber
                    // stops the logging.
                    EventAvailable(this, new ISMessageArgs { message = isMessage });

                    foreach (string str in isMessage.results.Values) {
                        Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.DEBUG, str);
                    }
                }
            }
        }

        /// <summary>
        /// Returns null if the packet is too short for the indexes used, since the
        /// IndexOutOfRangeException is caught here. A length byte matching no case returns an empty
        /// message, which ParseResponse still raises.
        /// </summary>
        private ISMessage ParseTemperaturePacket(byte[] response) {
            string byteText = "";
            foreach (byte bt in response)
                byteText += " " + String.Format("{0:X2}", bt);

            ISMessage isMessage = null;

            try {
                isMessage = new ISMessage();

                // Bytes 3 to 5 form a 24-bit ID, first byte most significant: 01 02 03 gives
                // 0x010203 = 66051.
                uint deviceID = (uint)(response[3] << 16) | (uint)(response[4] << 8) | response[5];

                switch (response[13]) {
                    case 0x0A:  // battery temp only
                    case 0x2A:  // battery temp and status only - new
                        {
                            byte status = (response[13] == 0x0A) ? response[15] : response[17];
                            // Bytes 14 to 17 are reversed before BitConverter.ToSingle; on a
                            // little-endian host this reads the float with its most significant
                            // byte at index 14.
                            byte[] temp = { response[17], response[16], response[15], response[14] };
                            isMessage.results.Add("event0", "SE015|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + deviceID.ToString() + "|TEMPERATURE|0|" + BitConverter.ToSingle(temp, 0).ToString("N4"));

                            // Bit 0x40 of the status byte adds a second record carrying the same
                            // reading.
                            if ((status & 0x40) != 0)
                                isMessage.results.Add("event1", "DO499|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + deviceID.ToString() + "|TEMPERATURE|0|" + BitConverter.ToSingle(temp, 0).ToString("N4"));
                        }
                        break;

                    case 0x17:  // battery and aux temp
                    case 0x37:  // battery and aux temp and status - new
                        {
                            // The status byte sits at index 23 or 25 depending on the length byte,
                            // matching the longer packet variant.
                            byte status = (response[13] == 0x17) ? response[23] : response[25];

                            byte[] temp0 = { response[17], response[16], response[15], response[14] };
                            isMessage.results.Add("event0", "SE015|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + deviceID.ToString() + "|TEMPERATURE|0|" + BitConverter.ToSingle(temp0, 0).ToString("N4"));

                            byte[] temp1 = { response[21], response[20], response[19], response[18] };
                            isMessage.results.Add("event1", "SE015|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + deviceID.ToString() + "|TEMPERATURE|1|" + BitConverter.ToSingle(temp1, 0).ToString("N4"));

                            if ((status & 0x40) != 0)
                                isMessage.results.Add("event2", "DO499|" + DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss") + "|" + deviceID.ToString() + "|TEMPERATURE|0|" + BitConverter.ToSingle(temp1, 0).ToString("N4"));

                        }
                        break;
                }
            } catch (Exception ex) {
                isMessage = null;
                Logger.Instance.LogException(IS2000Common.Enums.ISLoggingLevel.ERROR, ex);
            }

            return isMessage;
        }
        
        /// <summary>
        /// Sums every byte except the last and compares only the low 8 bits: 72 03 AA gives 0x11F,
        /// so the last byte must be 0x1F.
        /// </summary>
        private bool IsChecksumValid(byte[] values) {
            // parse and check the checksum
            uint checkSum = 0;
            for (int i = 0; i < (values.Length - 1); i++)
                checkSum += values[i];

            return ((byte)checkSum == values[values.Length - 1]) ? true : false;
        }

        /// <summary>
        /// The byte sum wraps modulo 256, giving the same value IsChecksumValid computes; the
        /// caller must reserve the final byte.
        /// </summary>
        private void GenerateChecksum(byte[] command) {
            byte checksum = 0;
            for (int i = 0; i < (command.Length - 1); i++)
                checksum += command[i];

            command[command.Length - 1] = checksum;
        }

        /// <summary>
        /// Reads exactly the bytes reported as available and appends them to the shared buffer. The
        /// event argument is unused, so DataMonitor can call this with null.
        /// </summary>
        private void DataReceived(object sender, SerialDataReceivedEventArgs e) {
            lock (_serialLock) {
                byte[] dataBuffer = new byte[_comPort.BytesToRead];
                _comPort.Read(dataBuffer, 0, dataBuffer.Length);

                _serialData.AddRange(dataBuffer);
                Logger.Instance.LoggerWriteLine(IS2000Common.Enums.ISLoggingLevel.DEBUG, dataBuffer);
            }
        }
    }
}
