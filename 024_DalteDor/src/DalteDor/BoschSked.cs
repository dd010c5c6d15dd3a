/*
 * Holds one schedule entry as plain settable values: enabled and editable flags, seven weekday
 * flags, a holiday exception with eight holiday flags, a month, day, hour and minute, and a
 * numeric ID. Nothing here reads or checks these values, so any limits on them must be enforced by
 * the code that fills or sends them.
 */
namespace DalteDor
{
    public class BoschSked
    {
        #region Properties

        public bool Enabled { get; set; }
        public bool Editable { get; set; }
        
        public bool Monday { get; set; }
        public bool Tuesday { get; set; }
        /// <summary>
        /// The property is spelled Wedensday, and any code that binds to it by name has to use that
        /// exact spelling.
        /// </summary>
        public bool Wedensday { get; set; }
        public bool Thursday { get; set; }
        public bool Friday { get; set; }
        public bool Saturday { get; set; }
        public bool Sunday { get; set; }

        public bool ExceptHolidays { get; set; }
        public bool Holiday1 { get; set; }
        public bool Holiday2 { get; set; }
        public bool Holiday3 { get; set; }
        public bool Holiday4 { get; set; }
        public bool Holiday5 { get; set; }
        public bool Holiday6 { get; set; }
        public bool Holiday7 { get; set; }
        public bool Holiday8 { get; set; }

        /// <summary>
        /// These are raw bytes with no range check, so a Month of 13 or an Hour of 25 is accepted
        /// here.
        /// </summary>
        public byte Month { get; set; }
        public byte DayOfMonth { get; set; }
        public byte Hour { get; set; }
        public byte Minute { get; set; }

        public ushort SkedID { get; set; }

        #endregion

        /// <summary>
        /// Saturday, Sunday and SkedID are not assigned here but still start as false and 0 through
        /// C# defaults. As a result, a new schedule starts disabled, with every day and holiday
        /// flag cleared and a time of zero.
        /// </summary>
        public BoschSked()
        {
            this.Enabled = false;
            this.Editable = false;
            this.Monday = false;
            this.Tuesday = false;
            this.Wedensday = false;
            this.Thursday = false;
            this.Friday = false;
            this.ExceptHolidays = false;
            this.Holiday1 = false;
            this.Holiday2 = false;
            this.Holiday3 = false;
            this.Holiday4 = false;
            this.Holiday5 = false;
            this.Holiday6 = false;
            this.Holiday7 = false;
            this.Holiday8 = false;
            this.Month = 0;
            this.DayOfMonth = 0;
            this.Hour = 0;
            this.Minute = 0;
        }
    }
}
