using System.Dynamic;
using DalleMex.Z9SDK;
using Z9.Spcore.Proto;
using static System.Net.Mime.MediaTypeNames;

namespace DalleMex.Z9SDK
{
    /// <summary>
    /// Key from which GetZ9Id derives a panel Unid for a device.
    /// </summary>
    public class Z9AddressUnid
    {
        public DevType DeviceType { get; set; }
        /// <summary>
        /// Left at 0 when not set, as in DownloadHardware.
        /// </summary>
        public int SubControllerID { get; set; }
        public int DeviceID { get; set; }
        public DevSubControllerTypes SubControllerType { get; set; }
    }

    /// <summary>
    /// Kind of sub-controller a decoded unid belongs to; DecodeZ9Id leaves it Unknown.
    /// </summary>
    public enum DevSubControllerTypes
    {
        Unknown = 0,
        CreaderOut
    }
}
