/*
 * Access-control service for Alocity. It registers with the base service under number 3463453, the
 * same value as DriverNumberEnum.Alocity. It gets controller events from the shared AlocityManager
 * singleton, which owns the per-controller event queues that the base service reads.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;

namespace DalleMex.Alocity
{
    internal class AlocityDriver : UBaseAccessControlService
    {
        /// <summary>
        /// Captures AlocityManager.Instance when the driver is constructed. If Instance is replaced
        /// later, this driver keeps using the earlier object.
        /// </summary>
        AlocityManager Manager = AlocityManager.Instance;

        /// <summary>
        /// The id passed here must equal DriverNumberEnum.Alocity so that both places name the same
        /// driver.
        /// </summary>
        public AlocityDriver() : base(3463453, "Alocity Driver")
        {

        }

        /// <summary>
        /// pulseDuration defaults to 1 when the caller leaves it out.
        /// </summary>
        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1)
        {

        }

        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode)
        {

        }

        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            // The queue comes from the manager, so events the manager enqueues for controllerId
            // become visible to the base service through this call.
            return Manager.GetEventQueue(controllerId);
        }

        protected override void LoadAdditionalSettings()
        {

        }

        protected override void MomentaryUnlock(uint controllerID, string doorID)
        {

        }

        protected override void PollController(uint controllerId, bool startPolling)
        {
        }

        protected override void PopulateInitialControllers()
        {

        }

        protected override void ProcessExecuteMacro(uint controllerId, int macroId)
        {
        }
        protected override void ProcessMaskContact(uint controllerId, ushort inputId, DoorMaskType mask)
        {

        }

        protected override void ProcessMaskInput(uint controllerId, int inputId, bool mask)
        {

        }

        protected override void ProcessRebootController(uint controllerId)
        {

        }

        protected override void ProcessResetController(uint controllerId)
        {

        }

        protected override void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer)
        {

        }

        protected override void ProcessTimeScheduleCommand(uint controllerId, uint timeScheduleId, ScheduleCommand sCommand)
        {

        }

        protected override void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath)
        {

        }

        protected override void SetDriverProperties()
        {

        }

        public override void StartDriver()
        {

        }
    }
}
