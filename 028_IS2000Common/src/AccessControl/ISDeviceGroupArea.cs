/*
 * Holds one device group area's settings: an id, a time schedule id, a reader mode and the device
 * id strings it covers.
 */
using IS2000Common.Enums;
using System.Collections.Generic;

namespace IS2000Common.AccessControl
{
    public class ISDeviceGroupArea
    {
        public ushort DeviceGroupAreaID { get; set; }
        public ushort TimeScheduleID { get; set; }
        public ISReaderMode ReaderMode { get; set; }
        public List<string> DeviceIDs { get; set; }

        public ISDeviceGroupArea()
        {
            DeviceGroupAreaID = 0;
            TimeScheduleID = 0;
            // The device list starts empty rather than null.
            DeviceIDs = new List<string>();
            ReaderMode = ISReaderMode.Default;
        }
    }
}
