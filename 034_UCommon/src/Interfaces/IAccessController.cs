/*
 * Add-or-modify calls for users, time schedules and holidays, none of which takes a controller id.
 */
using System.Collections.Generic;
using UCommon.AccessControl;

namespace UCommon.Interfaces
{
    public interface IAccessController
    {
        void AddOrModifyUsers(List<Personnel> user);
        void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules);
        void AddOrModifyHoliday(List<Holiday> holidays);
    }
}
