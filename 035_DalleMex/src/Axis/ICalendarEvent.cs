/*
 * Holds one calendar event and renders it as an iCalendar VEVENT text block, adding RRULE and
 * RDATE lines only when their values are non-empty.
 */
using System;
using System.Collections.Generic;

namespace DalleMex.Axis
{
    class ICalendarEvent
    {
        internal DateTime DTStart { get; set; } = DateTime.MinValue;
        internal DateTime DTEnd { get; set; } = DateTime.MinValue;
        /// <summary>
        /// Holds only the BYDAY value; for example "MO,WE" is written as
        /// RRULE:FREQ=WEEKLY;BYDAY=MO,WE.
        /// </summary>
        internal string RecurrenceRule { get; set; } = string.Empty;
        internal List<string> RecurrenceDate { get; set; } = new List<string>();
        internal string Summary { get; set; } = string.Empty;

        /// <summary>
        /// The date digits in the format string are literal, so only the time of day of DTStart and
        /// DTEnd reaches the output.
        /// </summary>
        public override string ToString()
        {
            // 1970-01-01 は Zero DateTime であること
            return $"BEGIN:VEVENT\nSUMMARY:{Summary}\nDTSTART:{DTStart:19700101THHmmss}\nDTEND:{DTEnd:19700101THHmmss}\n" +
                (string.IsNullOrEmpty(RecurrenceRule) ? string.Empty : "RRULE:FREQ=WEEKLY;BYDAY=" + RecurrenceRule + "\n") +
                (RecurrenceDate.Count == 0 ? string.Empty : "RDATE;VALUE=DATE:" + string.Join(",", RecurrenceDate) + "\n") +
                "END:VEVENT\n";
        }
    }
}
