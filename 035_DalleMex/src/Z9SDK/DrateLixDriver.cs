using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;

namespace DalleMex.Z9SDK
{
    /// <summary>
    /// Reader LED colours (names of CredReaderLedColor values) shown for each reader state on OSDP readers.
    /// </summary>
    public class OsdpColorConfig
    {
        public string NormalState { get; set; }
        public string AccessGrantState { get; set; }
        public string AccessDenyState { get; set; }
        public string AccessGrantPendingPin { get; set; }
        public string UnlockedState { get; set; }
    }

    /// <summary>
    /// Host-service side of the panels that dial in to AzureManager's listener: controllers come from the
    /// database, and each access-control callback is handed to the manager.
    /// </summary>
    internal class DrateLixDriver : UBaseAccessControlService, IAccessControlService
    {
        internal static OsdpColorConfig OsdpColorConfig { get; set; }
        private AzureManager Manager = AzureManager.Instance;

        public DrateLixDriver() : base(22000, "DrateLix Driver")
        {
            SetDriverProperties();
        }

        public void ProcessDeleteCredential(uint controllerId, List<Personnel> users) { Manager.RemoveCredential(controllerId, users); }
        public void ProcessDownloadACL(uint controllerId, List<AccessLevel> acls, bool isFullDownload) { Manager.DownloadAccessLevels(controllerId, acls, isFullDownload); }
        public void ProcessDownloadCardFormat(uint controllerId, List<CardFormat> formats) { Manager.ModifyCardFormat(controllerId, 0, formats); }
        public void ProcessDownloadHardware(uint controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload)
        {
            Manager.DownloadHardware(controllerId, inputs, outputs, readers, doors, subcontrollers, isFullDownload);
        }
        public void ProcessDownloadHoliday(uint controllerId, List<Holiday> holidays) { Manager.AddOrModifyHoliday(controllerId, holidays); }
        public void ProcessDownloadPersonnel(uint controllerId, List<Personnel> users, bool isFullDownload) { Manager.AddOrModifyUser(controllerId, users, isFullDownload); }
        public void ProcessDownloadSchedule(uint controllerId, List<TimeSchedule> timeSchedules, bool isFullDownload) { Manager.AddOrModifyTimeschedule(controllerId, 0, timeSchedules, isFullDownload); }
        public void ProcessDownloadTriggersAndMacros(uint controllerId, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear)
        {
            Manager.TriggerAndMacros(controllerId, triggers, procedures, proceduresToClear);
        }

        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1)
        {
            Manager.SetControlPoint(controllerID, new Output { DeviceAddress = Convert.ToInt32(deviceAddress), PulseTime = pulseDuration }, mode);
        }

        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode)
        {
            Manager.ChangeDoorMode(controllerID, doorID, UCommon.AccessControl.AccessControl.DecodeReaderMode(mode));
        }

        protected override void MomentaryUnlock(uint controllerID, string doorID)
        {
            Manager.MomentaryUnlock(controllerID, doorID);
        }

        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId) { return Manager.GetEventQueue(controllerId); }

        // StartDriver starts the manager (the Manager field) after the licence check.
        protected override void LoadAdditionalSettings()
        {
            Manager.DriverID = DriverId;
        }

        protected override void PollController(uint controllerId, bool startPolling)
        {
            try
            {
                if (startPolling)
                    LoadControllers(controllerId);
                else
                    Manager.RemoveController(controllerId);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        protected override void PopulateInitialControllers()
        {
            try
            {
                LoadControllers(null);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Registers this driver's polled controllers (or the one given) with the manager; the panel type
        /// is the controller's sub_controller_type (a UnityPanelType).
        /// </summary>
        private void LoadControllers(uint? onlyId)
        {
            using (DbConnection dbConn = DbFactory.CreateConnection())
            using (DbCommand cmd = DbFactory.CreateCommand())
            using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
            {
                dbConn.ConnectionString = DBConnString;
                dbConn.Open();
                cmd.Connection = dbConn;
                SetAppRole(cmd);
                cmd.CommandText = "SELECT * FROM controllers WHERE driver_id = @driverId AND controller_type = '22000'" + (onlyId.HasValue ? " AND controller_address = @controllerId" : "");
                AddParameter(cmd, "@driverId", DriverId);
                if (onlyId.HasValue)
                    AddParameter(cmd, "@controllerId", onlyId.Value);
                adapter.SelectCommand = cmd;
                DataTable dt = new DataTable();
                adapter.Fill(dt);
                foreach (DataRow row in dt.Rows)
                {
                    if (!Convert.ToBoolean(row["poll"]))
                        continue;
                    uint controllerId = Convert.ToUInt32(row["controller_address"]);
                    string pw = row["Password"] == DBNull.Value ? string.Empty : Convert.ToString(row["Password"]);
                    var parameters = new Dictionary<string, object>
                    {
                        { "controllerType", (UnityPanelType)Convert.ToInt32(row["sub_controller_type"]) },
                        { "controllerPassword", DecryptPassword(pw) },
                        { "macAddress", row["mac_address"] == DBNull.Value ? string.Empty : Convert.ToString(row["mac_address"]) },
                    };
                    if (!EventBuffer.ContainsKey(controllerId))
                        EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                    Manager.AddController(Convert.ToString(row["ec_1_ip_address"]), Convert.ToInt32(row["port2"] == DBNull.Value ? 0 : row["port2"]), controllerId, parameters);
                }
            }
        }

        protected override void ProcessExecuteMacro(uint controllerId, int macroId) { Manager.ExecuteMacro(controllerId, macroId); }
        protected override void ProcessMaskContact(uint controllerId, ushort inputId, DoorMaskType mask) { Manager.DoorContactMasking(controllerId, inputId, mask); }
        protected override void ProcessMaskInput(uint controllerId, int inputId, bool mask) { Manager.InputMasking(controllerId, new Input { DeviceAddress = inputId }, mask); }
        protected override void ProcessRebootController(uint controllerId) { Manager.RebootController(controllerId); }
        protected override void ProcessResetController(uint controllerId) { Manager.ResetController(controllerId); }
        protected override void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer)
        {
            Manager.SetControllerTime(controllerID, TimeZoneInfo.Local.Id, useNtp, ntpServer);
        }
        protected override void ProcessTimeScheduleCommand(uint controllerId, uint timeScheduleId, ScheduleCommand sCommand) { Manager.TimeScheduleCommand(controllerId, timeScheduleId, sCommand); }
        protected override void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath) { Manager.UpgradeFirmware(controllerID, subcontrollerID, filePath); }

        protected override void SetDriverProperties()
        {
        }

        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            DbParameter parameter = cmd.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(parameter);
        }
    }

    /// <summary>
    /// IS2000 model codes of the ZK panels, as the UnityPanelType that the controller carries.
    /// </summary>
    internal static class IS2ControllerType
    {
        public const UnityPanelType IN01 = UnityPanelType.ZK_100;
        public const UnityPanelType IN08 = UnityPanelType.ZK_200;
        public const UnityPanelType IN10 = UnityPanelType.ZK_400;
        public const UnityPanelType INBIO160 = UnityPanelType.ZK_400I;
        public const UnityPanelType INBIO260 = UnityPanelType.ZK_400II;
        public const UnityPanelType INBIO460 = UnityPanelType.ZK_400III;
    }

    /// <summary>
    /// Event codes the driver itself raises.
    /// </summary>
    internal static class DriverEventCode
    {
        public const string InitializationFailed = "DE001";
    }
}
