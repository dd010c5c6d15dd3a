namespace AxisInterface
{
    using System.Collections.Generic;
    using IS2000Common;
    using IS2000Common.BaseClass;
    using IS2000Common.Enums;

    internal partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Holidays reach the A1001 as the "holiday_time_schedule_N" companions of the time schedules,
        /// which AddOrModifyTimeschedule writes; a holiday change keeps them and is logged.
        /// </summary>
        protected override void AddOrModifyHoliday(List<ISHoliday> holidays)
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - AddOrModifyHoliday() {1} holidays", this.Address, holidays == null ? 0 : holidays.Count));
        }

        protected override void RemoveHoliday(List<ISHoliday> holidays)
        {
            Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Format("{0} - RemoveHoliday() {1} holidays", this.Address, holidays == null ? 0 : holidays.Count));
        }
    }
}
