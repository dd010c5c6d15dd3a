/*
 * Holds the settings of one access point: its reader, door contact, door strike output and two
 * request-to-exit inputs, the areas it leads from and to, strike and held-open timings, and
 * anti-passback settings.
 */
using UCommon.Enum;

namespace UCommon.AccessControl
{
    public class AccessPoint
    {
        public int ID { get; set; }
        public AccessConfigType APConfigType { get; set; }
        public Reader ReaderIn { get; set; }
        public Input DoorContact { get; set; }
        public Output DoorStrike { get; set; }
        public Input Rex1 { get; set; }
        public Input Rex2 { get; set; }
        public ushort AreaTo { get; set; }
        public ushort AreaFrom { get; set; }
        /// <summary>
        /// The four timings default to 5 for the normal strike and held-open times and 10 for the
        /// extended ones; this class does not fix their units.
        /// </summary>
        public int StrikeDuration { get; set; } = 5;
        public int ExtendedStrikeDuration { get; set; } = 10;
        public int DoorHeldTime { get; set; } = 5;
        public int ExtendedDoorHeldTime { get; set; } = 10;
        public int StrikeMode { get; set; }
        public int DoorFlags { get; set; }
        public string Description { get; set; } = string.Empty;
        public int DorveviaAPBMode { get; set; } // APBTimed APBArea APBFree
        public PassbackType APBType { get; set; }
        public bool APBTimed { get; set; }
        /// <summary>
        /// MasterAP starts at -1 rather than 0, so a new instance is not mistaken for one that
        /// points at ID 0.
        /// </summary>
        public int MasterAP { get; set; } = -1;
        public PassbackMode APBMode { get; set; } = PassbackMode.Hard;
        public int APBCooldownTime { get; set; }
    }
}
