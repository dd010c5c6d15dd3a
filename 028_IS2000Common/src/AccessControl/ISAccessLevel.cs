using System.Collections.Generic;

namespace IS2000Common.AccessControl
{
    /// <summary>
    /// An access level is a set of time schedules, each paired with the doors it applies to.
    /// </summary>
    public class ISAccessLevel
    {
        public string Name { get; set; }
        public string Description { get; set; }

        /// <summary>
        /// Keyed by time schedule id. Each schedule appears at most once, and its door list is
        /// replaced on every AddTimeSchedule call.
        /// </summary>
        Dictionary<ushort, List<string>> _timeAndDoors;
        public ushort AccessLevelID { get; set; }

        public bool IsDoubleTap { get; set; }

        // Associates time schedule ids with a list of doors.
        public Dictionary<ushort, List<string>> TimeAndDoors { get { return _timeAndDoors; } }

        public ISAccessLevel()
        {
            AccessLevelID = 0;
            Name = string.Empty;
            Description = string.Empty;
            IsDoubleTap = false;
            _timeAndDoors = new Dictionary<ushort, List<string>>();
        }

        /// <summary>
        /// Adds a relationship between a time schedule and the device ids given in doors.
        /// </summary>
        /// <param name="timeSchedule">The id of the time schedule.</param>
        /// <param name="doors">The id's of the doors that can either be a door (formatted as "XXX-RR") XXX = controller ID and RR is reader number, or can be device ID since all ID are unsigned ints.</param>
        public void AddTimeSchedule(ushort timeSchedule, string[] doors)
        {
            // Calling this again for the same schedule replaces its doors instead of appending, so
            // repeated calls never leave duplicate entries from earlier calls. A null doors array
            // throws at AddRange after the list has already been cleared.
            if (!_timeAndDoors.ContainsKey(timeSchedule))
            {
                _timeAndDoors.Add(timeSchedule, new List<string>());
            }
            _timeAndDoors[timeSchedule].Clear();  //clear the devices
            _timeAndDoors[timeSchedule].AddRange(doors);  //add them
        }

    }
}
