/*
 * Defines plain data holders for time schedules, with no behavior of their own. ISTimeInterval
 * keeps a start value, a stop value, seven weekday flags and eight holiday flags, and
 * ISTimeSchedule groups twelve such intervals under an ID, a name and a description. All members
 * are simple get/set pairs over private fields, so nothing checks that start comes before stop or
 * that any flag is set. The schedule constructor creates every interval, so a new schedule has
 * twelve empty intervals rather than null slots.
 */
using IS2000Common.Enums;
using IS2000_Library;
using Timer = System.Threading.Timer;

namespace IS2000Common
{
    /// <summary>
    /// One time window and the days it applies to; a new instance has 0 for both times and every
    /// flag false, from field defaults.
    /// </summary>
    public class ISTimeInterval
    {
        /// <summary>
        /// Stored as raw integers; this class fixes no unit or range, so their meaning comes from
        /// the code that fills them.
        /// </summary>
        private int _startTime;
        private int _stopTime;
        private bool _monday;
        private bool _tuesday;
        private bool _wedensday;
        private bool _thursday;
        private bool _friday;
        private bool _saturday;
        private bool _sunday;
        /// <summary>
        /// Eight separate holiday flags alongside the weekday flags; each is set and read
        /// independently.
        /// </summary>
        private bool _holiday1;
        private bool _holiday2;
        private bool _holiday3;
        private bool _holiday4;
        private bool _holiday5;
        private bool _holiday6;
        private bool _holiday7;
        private bool _holiday8;

        /// <summary>
        /// Any int is accepted, including a negative value or one greater than StopTime.
        /// </summary>
        public int StartTime
        {
            get { return _startTime; }
            set { _startTime = value; }
        }

        public int StopTime
        {
            get { return _stopTime; }
            set { _stopTime = value; }
        }

        public bool Monday
        {
            get { return _monday; }
            set { _monday = value; }
        }

        public bool Tuesday
        {
            get { return _tuesday; }
            set { _tuesday = value; }
        }

        public bool Wedensday
        {
            get { return _wedensday; }
            set { _wedensday = value; }
        }

        public bool Thursday
        {
            get { return _thursday; }
            set { _thursday = value; }
        }

        public bool Friday
        {
            get { return _friday; }
            set { _friday = value; }
        }

        public bool Saturday
        {
            get { return _saturday; }
            set { _saturday = value; }
        }

        public bool Sunday
        {
            get { return _sunday; }
            set { _sunday = value; }
        }

        /// <summary>
        /// Holiday1 through Holiday8 map one to one onto the eight fields above.
        /// </summary>
        public bool Holiday1
        {
            get { return _holiday1; }
            set { _holiday1 = value; }
        }

        public bool Holiday2
        {
            get { return _holiday2; }
            set { _holiday2 = value; }
        }

        public bool Holiday3
        {
            get { return _holiday3; }
            set { _holiday3 = value; }
        }

        public bool Holiday4
        {
            get { return _holiday4; }
            set { _holiday4 = value; }
        }

        public bool Holiday5
        {
            get { return _holiday5; }
            set { _holiday5 = value; }
        }

        public bool Holiday6
        {
            get { return _holiday6; }
            set { _holiday6 = value; }
        }

        public bool Holiday7
        {
            get { return _holiday7; }
            set { _holiday7 = value; }
        }

        public bool Holiday8
        {
            get { return _holiday8; }
            set { _holiday8 = value; }
        }
    }

    /// <summary>
    /// Groups twelve time windows for one schedule; the slots are fixed properties rather than a
    /// list, so code that walks them must name each one.
    /// </summary>
    public class ISTimeSchedule
    {
        /// <summary>
        /// Identifier exposed through ScheduleID; it stays 0 until set.
        /// </summary>
        private int _scheduleID;
        /// <summary>
        /// Name and description stay null until assigned, since the constructor sets only the
        /// intervals.
        /// </summary>
        private string _name;
        private string _description;
        /// <summary>
        /// Slots one to twelve, each exposed by the matching IntervalN property.
        /// </summary>
        private ISTimeInterval _interval1;
        private ISTimeInterval _interval2;
        private ISTimeInterval _interval3;
        private ISTimeInterval _interval4;
        private ISTimeInterval _interval5;
        private ISTimeInterval _interval6;
        private ISTimeInterval _interval7;
        private ISTimeInterval _interval8;
        private ISTimeInterval _interval9;
        private ISTimeInterval _interval10;
        private ISTimeInterval _interval11;
        private ISTimeInterval _interval12;

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }

        /// <summary>
        /// Setters accept any value, including null, which replaces the instance created by the
        /// constructor.
        /// </summary>
        public ISTimeInterval Interval1
        {
            get { return _interval1; }
            set { _interval1 = value; }
        }

        public ISTimeInterval Interval2
        {
            get { return _interval2; }
            set { _interval2 = value; }
        }

        public ISTimeInterval Interval3
        {
            get { return _interval3; }
            set { _interval3 = value; }
        }

        public ISTimeInterval Interval4
        {
            get { return _interval4; }
            set { _interval4 = value; }
        }

        public ISTimeInterval Interval5
        {
            get { return _interval5; }
            set { _interval5 = value; }
        }

        public ISTimeInterval Interval6
        {
            get { return _interval6; }
            set { _interval6 = value; }
        }

        public ISTimeInterval Interval7
        {
            get { return _interval7; }
            set { _interval7 = value; }
        }

        public ISTimeInterval Interval8
        {
            get { return _interval8; }
            set { _interval8 = value; }
        }

        public ISTimeInterval Interval9
        {
            get { return _interval9; }
            set { _interval9 = value; }
        }

        public ISTimeInterval Interval10
        {
            get { return _interval10; }
            set { _interval10 = value; }
        }

        public ISTimeInterval Interval11
        {
            get { return _interval11; }
            set { _interval11 = value; }
        }

        public ISTimeInterval Interval12
        {
            get { return _interval12; }
            set { _interval12 = value; }
        }

        public int ScheduleID
        {
            get { return _scheduleID; }
            set { _scheduleID = value; }
        }

        /// <summary>
        /// Creating all twelve intervals here lets callers set, for example, Interval3.Monday on a
        /// fresh schedule without a null check.
        /// </summary>
        public ISTimeSchedule()
        {
            _interval1 = new ISTimeInterval();
            _interval2 = new ISTimeInterval();
            _interval3 = new ISTimeInterval();
            _interval4 = new ISTimeInterval();
            _interval5 = new ISTimeInterval();
            _interval6 = new ISTimeInterval();
            _interval7 = new ISTimeInterval();
            _interval8 = new ISTimeInterval();
            _interval9 = new ISTimeInterval();
            _interval10 = new ISTimeInterval();
            _interval11 = new ISTimeInterval();
            _interval12 = new ISTimeInterval();
        }
    }
}
