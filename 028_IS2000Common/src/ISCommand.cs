/*
 * Carries one outgoing command for a controller and point: the command type, point kind, sequence
 * number, IP address, a string-keyed parameter bag and the command itself as a list of byte-array
 * packets. Callers append packets with AddCommandBytes, set CurrentPacketIndex, then read the
 * selected packet with GetCommandBytes.
 */
using IS2000Common.Enums;
using System;
using System.Collections.Generic;

namespace IS2000Common
{
    public class ISCommand
    {
        public byte CurrentPacketIndex { get { return _currentPacketIndex; } set { _currentPacketIndex = value; } }
        public uint SequenceID { get { return _seqID; } set { _seqID = value; } }
        public ushort PointID { get { return _pointID; } set { _pointID = value; } }
        public string IPAddress { get { return _ipaddress; } set { _ipaddress = value; } }
        public ISCommandType CommandType { get { return _commandType; } set { _commandType = value; } }

        /// <summary>
        /// Read-only, so the controller ID can only come from the constructor.
        /// </summary>
        public UInt32 ControllerID
        {
            get { return _controllerID; }
        }
        public Byte TotalNumPackets
        {
            // The count is cast to byte, so 256 packets would read as 0.
            get { return (byte)_commandBytes.Count; }
        }

        public ISPoint PointType { get { return _pointType; } set { _pointType = value; } }

        public Dictionary<string, object> Parameters
        {
            get { return _commandParameters; }
        }

        // intenal stuff.
        UInt32 _controllerID;
        string _ipaddress;
        ISCommandType _commandType;
        ISPoint _pointType;
        UInt32 _seqID;
        UInt16 _pointID;
        List<byte[]> _commandBytes;
        Byte _currentPacketIndex;
        Dictionary<string, object> _commandParameters;
        private DateTime _lastSentTime = DateTime.MinValue;
        public ISCommand(UInt32 controllerID, UInt16 pointID)
        {
            _controllerID = controllerID;
            _pointID = pointID;

            // Both collections are created here, so Parameters and AddCommandBytes never see null.
            _commandParameters = new Dictionary<string, object>();
            _commandBytes = new List<byte[]>();
        }
        /// <summary>
        /// A command for the controller as a whole (point 0).
        /// </summary>
        public ISCommand(UInt32 controllerID) : this(controllerID, 0)
        {
        }
        public void AddCommandBytes(byte[] cmd)
        {
            // The order of these calls fixes each packet's index, with the first one added at
            // index 0.
            _commandBytes.Add(cmd);
        }

        public byte[] GetCommandBytes()
        {
            // Throws ArgumentOutOfRangeException when CurrentPacketIndex is not below the packet
            // count, including when no packets were added.
            return _commandBytes[CurrentPacketIndex];
        }

    }

}
