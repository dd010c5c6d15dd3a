/*
 * Holds one access level: its name, description and ID, plus a map from each time schedule ID to
 * the door IDs used with it.
 */
using System.Collections.Generic;

namespace AxisInterface
{
    public class AxisAccessLevel
    {
        private string _name = string.Empty;
        public string Name {
            get { return _name; }
            set { _name = value; }
        }

        private string _description = string.Empty;
        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }

        private ushort _accessLevelID;
        public ushort AccessLevelID
        {
            get { return _accessLevelID; }
            set { _accessLevelID = value; }
        }

        private Dictionary<ushort, List<ushort>> _timeAndDoors;
        public Dictionary<ushort, List<ushort>> TimeAndDoors
        {
            get
            {
                return _timeAndDoors;
            }
        }

        public AxisAccessLevel()
        {
            this._timeAndDoors = new Dictionary<ushort, List<ushort>>();
        }

        /// <summary>
        /// Replaces rather than merges. Calling it for schedule 3 with doors {1,2} and then {4}
        /// leaves only {4}. A null array throws from AddRange after the entry has already been
        /// created and cleared.
        /// </summary>
        public void AddTimeSchedule(ushort timeSchedule, ushort[] doors)
        {
            if(!_timeAndDoors.ContainsKey(timeSchedule))
                this._timeAndDoors.Add(timeSchedule, new List<ushort>());

            this._timeAndDoors[timeSchedule].Clear();
            this._timeAndDoors[timeSchedule].AddRange(doors);
        }
    }
}
