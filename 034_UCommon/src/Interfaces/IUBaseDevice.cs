/*
 * Read-write identity contract that UBaseDevice implements: cluster id and cluster type, device
 * id, name, description, location and priority.
 */
using UCommon.Enum;

namespace UCommon.Base
{
    public interface IUBaseDevice
    {
        uint DeviceClusterID { get; set; }
        DatabaseType DeviceClusterType { get; set; }
        uint DeviceID { get; set; }
        string DeviceName { get; set; }
        string Description { get; set; }
        string Location { get; set; }
        uint Priority { get; set; }
    }
}
