/*
 * Describes a holiday with a name, a description, start and stop dates and eight on/off group
 * flags, each held in its own backing field. The generic IComparable overload orders holidays by
 * start date alone. A second overload compares the name with a string, ignoring case.
 */
using System;

namespace IS2000Common
{
    public class ISHoliday : IComparable<ISHoliday>
    {
        DateTime _startDate;
        DateTime _stopDate;
        string _name;
        string _description;
        bool _h1;
        private bool _h2;
        private bool _h3;
        private bool _h4;
        private bool _h5;
        private bool _h6;
        private bool _h7;
        private bool _h8;

        public bool HolidayGroup1 { get { return _h1; } set { _h1 = value; } }

        public bool HolidayGroup2 { get { return _h2; } set { _h2 = value; } }

        public bool HolidayGroup3 { get { return _h3; } set { _h3 = value; } }

        public bool HolidayGroup4 { get { return _h4; } set { _h4 = value; } }

        public bool HolidayGroup5 { get { return _h5; } set { _h5 = value; } }

        public bool HolidayGroup6 { get { return _h6; } set { _h6 = value; } }

        public bool HolidayGroup7 { get { return _h7; } set { _h7 = value; } }

        public bool HolidayGroup8 { get { return _h8; } set { _h8 = value; } }

        public string Name { get { return _name; } set { _name = value; } }

        public string Description { get { return _description; } set { _description = value; } }

        public DateTime StartDate { get { return _startDate; } set { _startDate = value; } }

        public DateTime StopDate { get { return _stopDate; } set { _stopDate = value; } }

        public int CompareTo(ISHoliday holiday)
        {
            // Only StartDate is compared, so two holidays that start at the same moment compare as
            // equal whatever their names or stop dates; a null argument throws
            // NullReferenceException.
            return this.StartDate.CompareTo(holiday.StartDate);
        }

        public int CompareTo(string name)
        {
            // Both sides are lowercased with the current culture before the culture-sensitive
            // compare; a null Name or null argument throws NullReferenceException.
            return this.Name.ToLower().CompareTo(name.ToLower());
        }

    }
}
