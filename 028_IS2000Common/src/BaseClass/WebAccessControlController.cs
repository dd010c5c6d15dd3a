using IS2000Common.Enums;
using System.Collections.Generic;

namespace IS2000Common.BaseClass
{
    public abstract class WebAccessControlController : WebController
    {
        protected abstract void RebootController();
        protected abstract void AddOrModifyUser(List<ISUser> user);
        protected abstract void RemoveUser(ISUser user);
        protected abstract void AddOrModifyTimeschedule(List<ISTimeSchedule> timeSchedules);
        protected abstract void DeleteTimeSchedule(ushort pointID, List<ISTimeSchedule> timeSchedules);
        protected abstract void AddOrModifyHoliday(List<ISHoliday> holidays);
        protected abstract void RemoveHoliday(List<ISHoliday> holidays);
        protected abstract void ChangeReaderMode(ushort pointID, ISReaderMode mode);
        protected abstract void GetAuditTrail(System.DateTime rowToStart);
        protected abstract void ModifyCardFormat(List<ISCardFormat> format);
        public abstract bool NeedsProcessQueue();
    }
}
