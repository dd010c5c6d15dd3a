/*
 * Carries an access level, a list of integer keys and a start and stop value for each weekday as
 * plain settable properties, with no logic or checks of its own.
 */
using System.Collections.Generic;

namespace KeySystemsInterface
{
    public class KeySystemAccessLevel
    {
        /// <summary>
        /// Not initialized here, so it is null until a caller assigns a list.
        /// </summary>
        public List<int> KeyList { get; set; }
        public int AccessLevel { get; set; }
        public int MondayStart { get; set; }
        public int MondayStop { get; set; }
        public int TuesdayStart { get; set; }
        public int TuesdayStop { get; set; }
        public int WedensdayStart { get; set; }
        public int WedensdayStop { get; set; }
        public int ThursdayStart { get; set; }
        public int ThursdayStop { get; set; }
        public int FridayStart { get; set; }
        public int FridayStop { get; set; }
        public int SaturdayStart { get; set; }
        public int SaturdayStop { get; set; }
        public int SundayStart { get; set; }
        public int SundayStop { get; set; }
    }
}
