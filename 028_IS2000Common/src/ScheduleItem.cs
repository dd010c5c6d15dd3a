/*
 * Describes a one-time or weekly recurring window with a start and a stop time, and treats two
 * items as equal when those two times match.
 */
using System;

namespace IS2000Common
{
    public class ScheduleItem
    {
        public bool IsOneTime { get; set; }
        public bool Monday { get; set; }
        public bool Tuesday { get; set; }
        public bool Wedensday { get; set; }
        public bool Thursday { get; set; }
        public bool Friday { get; set; }
        public bool Saturday { get; set; }
        public bool Sunday { get; set; }
        public DateTime Start { get; set; }
        public DateTime Stop { get; set; }

        /// <summary>
        /// Defaults to a one-time item with no weekdays and both times at DateTime.MinValue.
        /// </summary>
        public ScheduleItem()
        {
            IsOneTime = true;
            Monday = false;
            Tuesday = false;
            Wedensday = false;
            Thursday = false;
            Friday = false;
            Saturday = false;
            Sunday = false;
            Start = DateTime.MinValue;
            Stop = DateTime.MinValue;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;
            ScheduleItem si = obj as ScheduleItem;
            if ((System.Object)si == null)
                return false;

            // Only Start and Stop are compared; items that differ only in IsOneTime or in day
            // flags are still equal.
            return (si.Start == Start && si.Stop == Stop);
        }
    }
}
