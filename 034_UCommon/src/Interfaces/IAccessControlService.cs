/*
 * Contract for pushing configuration to the controller named by controllerId: card formats,
 * personnel, schedules, access levels, hardware, holidays, and triggers with their procedures,
 * plus credential deletion.
 */
using System.Collections.Generic;
using UCommon.AccessControl;
namespace UCommon.Interfaces
{
    public interface IAccessControlService
    {
        void ProcessDownloadCardFormat(uint controllerId, List<CardFormat> formats);
        void ProcessDownloadPersonnel(uint controllerId, List<Personnel> users, bool isFullDownload);
        void ProcessDownloadSchedule(uint controllerId, List<TimeSchedule> timeSchedules, bool isFullDownload);
        void ProcessDownloadACL(uint controllerId, List<AccessLevel> acls, bool isFullDownload);
        /// <summary>
        /// All device lists for the hardware arrive together in this one call.
        /// </summary>
        void ProcessDownloadHardware(uint controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload);
        void ProcessDownloadHoliday(uint controllerId, List<Holiday> holidays);
        /// <summary>
        /// proceduresToClear carries procedure ids separately from the procedure objects in the
        /// procedures list.
        /// </summary>
        void ProcessDownloadTriggersAndMacros(uint controllerId, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear);
        void ProcessDeleteCredential(uint controllerId, List<Personnel> users);
    }
}
