/*
 * Two data holders for the ZK driver: ZKLockInfo describes one lock and derives its reader
 * address, and PhotoCache keeps photo bytes with their modified and last-accessed times.
 */
using NLog;
using System;
using System.Data.Common;
using System.Data.SqlClient;
using UCommon;
using UCommon.Base;

namespace DalleMex.ZK
{
    internal class ZKLockInfo
    {
        /// <summary>
        /// Rebuilt on each read; DriverId 7, ControllerID 3 and SubcontrollerAddress 2 give
        /// "7.3.2.R1".
        /// </summary>
        internal string ReaderAddress { get { return string.Format(@"{0}.{1}.{2}.R1", DriverId, ControllerID, SubcontrollerAddress); } }
        internal string LockName { get; set; }
        /// <summary>
        /// DateTime.MinValue means no event has been seen yet.
        /// </summary>
        internal DateTime LastEventTime { get; set; } = DateTime.MinValue;

        internal string SerialNumber { get; set; }
        internal string DoorID { get; set; }
        internal string DeviceID { get; set; }
        /// <summary>
        /// Copied from the static UBaseService.DriverId when the instance is created; later changes
        /// to it do not reach existing objects.
        /// </summary>
        internal int DriverId { get; set; } = UBaseService.DriverId;
        internal uint ControllerID { get; set; }
        internal uint SubcontrollerAddress { get; set; }
        internal string ZKType { get; set; } = string.Empty;

        internal  int FirmwareVersion { get; set; }
        internal bool LockOnline { get; set; } = false;
    }

    internal class PhotoCache
    {
        internal byte[] PhotoData { get; set; }
        internal DateTime ModifiedDate { get; set; } = DateTime.MinValue;
        internal DateTime LastAccessed { get; set; } = DateTime.MinValue;
    }
}
