/*
 * One part of the partial UBaseDevice: cluster id and its database type, device id, name,
 * description, location and priority, inherited by the device classes.
 */
using UCommon.Enum;

namespace UCommon.Base
{
    public partial class UBaseDevice : IUBaseDevice
    {
        public uint DeviceClusterID { get; set; }
        public DatabaseType DeviceClusterType { get; set; }
        public uint DeviceID { get; set; }
        public string DeviceName { get; set; }
        public string Description { get; set; }
        public string Location { get; set; }
        public uint Priority { get; set; }
    }
}
