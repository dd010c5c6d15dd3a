/*
 * A subcontroller under ControllerId, with an enable flag, network and serial addressing, a model
 * number, and a property list that starts empty rather than null.
 */
using System.Collections.Generic;
using UCommon.Base;

namespace UCommon.AccessControl
{
    public class SubController
    {
        public uint ControllerId { get; set; }
        public uint SubControllerId { get; set; }
        public bool Enabled { get; set; }
        public string IPAddress { get; set; }
        public string MACAddress { get; set; }
        public uint ComPort { get; set; }
        public uint ComAddress { get; set; }
        public uint Model { get; set; }
        public List<UProperty> Propeties { get; set; } = new List<UProperty>();
    }
}
