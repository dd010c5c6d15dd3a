/*
 * Carries a message received from a controller: its IP address, its controller and device IDs, its
 * point type, its command type and a results dictionary of string values. ISMessageArgs wraps one
 * message as event data.
 */
using IS2000Common.Enums;
using System;
using System.Collections.Generic;

namespace IS2000Common
{
    public class ISMessage
    {
        public Dictionary<string, string> results;
        private uint _controllerID;
        uint _deviceID;
        string _ipaddress;
        /// <summary>
        /// PointType is Reader until it is set.
        /// </summary>
        ISPoint _pointType = ISPoint.Reader;
        ISCommandType _commandType;
        DateTime _receivedTime = DateTime.Now;


        public string IPAddress { get { return _ipaddress; } set { _ipaddress = value; } }

        public uint DeviceID { get { return _deviceID; } set { _deviceID = value; } }

        public uint ControllerID { get { return _controllerID; } set { _controllerID = value; } }

        public ISPoint PointType { get { return _pointType; } set { _pointType = value; } }

        public ISCommandType CommandType { get { return _commandType; } set { _commandType = value; } }

        public ISMessage()
        {
            // results starts empty rather than null.
            results = new Dictionary<string, string>();
        }


    }

    public class ISMessageArgs : EventArgs
    {

        public ISMessage message;
    }
}
