/*
 * Holds a holiday's date range, name, description and eight group flags, and compares holidays
 * either by start date or by name.
 */
using System;

namespace UCommon.AccessControl
{
    public class Holiday
    {
        public bool HolidayGroup1 { get; set; }
        public bool HolidayGroup2 { get; set; }
        public bool HolidayGroup3 { get; set; }
        public bool HolidayGroup4 { get; set; }
        public bool HolidayGroup5 { get; set; }
        public bool HolidayGroup6 { get; set; }
        public bool HolidayGroup7 { get; set; }
        public bool HolidayGroup8 { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime StopDate { get; set; }
        /// <summary>
        /// Orders by StartDate alone, ignoring StopDate and the group flags, so two holidays that
        /// start at the same instant compare as 0.
        /// </summary>
        public int CompareTo(Holiday holiday)
        {
            return StartDate.CompareTo(holiday.StartDate);
        }
        /// <summary>
        /// Compares names without regard to case by lowering both strings with the current culture;
        /// a null Name or name throws.
        /// </summary>
        public int CompareTo(string name)
        {
            return Name.ToLower().CompareTo(name.ToLower());
        }
    }
}
