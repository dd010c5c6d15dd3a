/*
 * Abstract base for access-control drivers. It adds to the controller base the abstract operations
 * that a concrete driver must implement: pushing personnel, time schedules, holidays and access
 * levels to the hardware, and masking inputs or door contacts. It also holds a cancellation source
 * that subclasses can use to stop their work.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Threading;
using UCommon.AccessControl;
using UCommon.Enum;

namespace UCommon.Base
{
    public abstract class UBaseAccessController : UBaseController
    {
        protected static readonly int MAX_APB_AREAS = 127;

        protected abstract void AddOrModifyUsers(List<Personnel> user, bool isFullDownload);
        protected abstract void AddOrModifyTimeschedule(List<TimeSchedule> timeSchedules);
        protected abstract void AddOrModifyHoliday(List<Holiday> holidays);
        protected abstract void AccessLevels(List<AccessLevel> acl);
        protected abstract void InputMasking(Input input, bool masking);
        protected abstract void MaskDoorContact(int doorID, DoorMaskType maskType);

        /// <summary>
        /// Created with the instance and replaceable through the setter, so subclasses can swap in
        /// a fresh source after cancelling the old one.
        /// </summary>
        protected CancellationTokenSource CancelFromSource { get; set; } = new CancellationTokenSource();

        protected UBaseAccessController()
        { }
    }
}
