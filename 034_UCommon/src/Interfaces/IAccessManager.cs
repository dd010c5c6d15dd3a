/*
 * Per-controller commands: reboot, schedule and holiday changes, reader mode, card format, users,
 * credential removal, input masking and schedule commands. Five of the methods also address a
 * point by a ushort pointID.
 */
using System.Collections.Generic;
using UCommon.AccessControl;
using UCommon.Enum;


namespace UCommon.Interfaces
{
    public interface IAccessManager
    {
        void RebootController(uint controllerID);
        void AddOrModifyTimeschedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules);
        void RemoveTimeSchedule(uint controllerID, ushort pointID, List<TimeSchedule> timeSchedules);
        /// <summary>
        /// Unlike RemoveHoliday, this takes no pointID.
        /// </summary>
        void AddOrModifyHoliday(uint controllerID, List<Holiday> holidays);
        void RemoveHoliday(uint controllerID, ushort pointID, List<Holiday> holidays);
        void ChangeReaderMode(uint controllerID, ushort pointID, ReaderMode mode);
        void ModifyCardFormat(uint controllerID, ushort pointID, List<CardFormat> format);
        void AddOrModifyUser(uint controllerID, List<Personnel> user, bool isFullDownload);
        void RemoveCredential(uint controllerID, List<Personnel> user);
        void InputMasking(uint controllerID, Input input, bool mask);
        /// <summary>
        /// scheduleID is a uint here, while TimeSchedule.ScheduleID is an int.
        /// </summary>
        void TimeScheduleCommand(uint controllerID, uint scheduleID, ScheduleCommand sCommand);
    }

   
}
