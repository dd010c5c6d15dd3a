using System.Collections.Generic;

namespace UCommon.AccessControl
{
    /// <summary>
    /// Doors are stored as a list of pairs, not a dictionary, so one access point can appear more
    /// than once.
    /// </summary>
    public class AccessLevel
    {
        public int AccessLevelID { get; set; }
        public bool IsDoubleTap { get; set; }
        // ushort is the access point
        // string is the timezone in the AP
        public List<KeyValuePair<ushort, string>> TimeAndDoors { get; set; } = new List<KeyValuePair<ushort, string>>();
        public string Name { get; set; } = string.Empty;
        
        public string Description { get; set; } = string.Empty;
    }
}
