/*
 * Ties a holiday name and schedule ID to a list of ScheduleItem entries; the constructor sets an
 * empty name, ID zero and an empty list.
 */
using System;
using System.Collections.Generic;

namespace IS2000Common
{
    public class SubtractiveSchedule
    {
        public string HolidayName { get; set; }
        public uint ScheduleID { get; set; }
        public List<ScheduleItem> ScheduleItem { get; set; }


        public SubtractiveSchedule()
        {
            this.HolidayName = String.Empty;
            this.ScheduleItem = new List<ScheduleItem>();
            this.ScheduleID = 0;
        }
    }
}
