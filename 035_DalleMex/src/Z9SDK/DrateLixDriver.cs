/*
 * Runs the access-control driver numbered 22000 on UBaseAccessControlService and forwards each
 * download, command and control callback to the one shared AzureManager instance. Controllers are
 * read from the controllers table. Only polled rows of this driver whose controller_type is 22000
 * reach the manager, each with its panel type, decrypted password and MAC address, and each gets
 * an event buffer. Some callbacks first add data from the database: sub-controller rows for
 * hardware downloads, and the gmt_offset zone for setting the time. Both of these go through
 * ControllerRows, keyed by the address "DriverId.controllerId". Settings load stores the driver id
 * in the manager and keeps the OSDP reader colours in a static property that serves the whole
 * process.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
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
        /// <summary>
        /// Values are the raw text from ReadSys1. Once any one of them is set, the others may still
        /// be null or empty and are kept as they are.
        /// </summary>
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
        /// <summary>
        /// Static, so one value serves every driver instance in the process. It is null when no
        /// colour is configured and is reassigned on each LoadAdditionalSettings call.
        /// </summary>
        internal static OsdpColorConfig OsdpColorConfig { get; set; }
        /// <summary>
        /// AzureManager.Instance is shared, so anything set on it here, such as DriverID, is seen
        /// by every user of the manager.
        /// </summary>
        private AzureManager Manager = AzureManager.Instance;

        /// <summary>
        /// The number 22000 matches the controller_type '22000' that LoadControllers filters on.
        /// </summary>
        public DrateLixDriver() : base(22000, "DrateLix Driver")
        {
            SetDriverProperties();
        }

        public void ProcessDeleteCredential(uint controllerId, List<Personnel> users) { Manager.RemoveCredential(controllerId, users); }
        /// <summary>
        /// 116 lines name doors by their index on the controller; the Z9 controller reads "driver.controller.brd.Rn" as
        /// door brd*16+n-1, so index d becomes board d/16, reader d%16+1.
        /// </summary>
        public void ProcessDownloadACL(uint controllerId, List<AccessLevel> acls, bool isFullDownload)
        {
            // Addresses are put on the access levels before they are handed over. For example,
            // door 0 becomes "DriverId.controllerId.0.R1", door 15 becomes ".0.R16", and door 17
            // becomes ".1.R2".
            acls.AddressDoorsByIndex(door => $"{DriverId}.{controllerId}.{door / 16}.R{door % 16 + 1}");
            Manager.DownloadAccessLevels(controllerId, acls, isFullDownload);
        }
        public void ProcessDownloadCardFormat(uint controllerId, List<CardFormat> formats) { Manager.ModifyCardFormat(controllerId, 0, formats); }
        /// <summary>
        /// The command lines carry no sub-controllers: the controller's sub_controllers rows are added (number, model as
        /// a UnityPanelType number, poll, comm channel).
        /// </summary>
        public void ProcessDownloadHardware(uint controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload)
        {
            // @address is filled by ControllerRows as "DriverId.controllerId", and the
            // sub-controllers are appended in ascending address order.
            string sql = "SELECT sub_controller_address, sub_controller_type, poll, comm_channel FROM sub_controllers WHERE controller_address = @address ORDER BY sub_controller_address";
            foreach (DataRow row in ControllerRows(sql, controllerId).Rows)
            {
                // Rows are appended to the caller's list, so entries it already holds stay in
                // front. A null poll gives Enabled false, and a null comm_channel gives ComPort 0.
                subcontrollers.Add(new SubController
                {
                    ControllerId = controllerId,
                    SubControllerId = Convert.ToUInt32(row["sub_controller_address"]),
                    Model = Convert.ToUInt32(row["sub_controller_type"]),
                    Enabled = row["poll"] != DBNull.Value && Convert.ToBoolean(row["poll"]),
                    ComPort = row["comm_channel"] == DBNull.Value ? 0 : Convert.ToUInt32(row["comm_channel"])
                });
            }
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
            // Convert.ToInt32 throws FormatException on a non-numeric deviceAddress. The
            // sub-controller id is not passed on; the output is named only by its device address.
            Manager.SetControlPoint(controllerID, new Output { DeviceAddress = Convert.ToInt32(deviceAddress), PulseTime = pulseDuration }, mode);
        }

        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode)
        {
            // The numeric mode is decoded by AccessControl.DecodeReaderMode before it is passed
            // on.
            Manager.ChangeDoorMode(controllerID, doorID, UCommon.AccessControl.AccessControl.DecodeReaderMode(mode));
        }

        protected override void MomentaryUnlock(uint controllerID, string doorID)
        {
            Manager.MomentaryUnlock(controllerID, doorID);
        }

        /// <summary>
        /// The base class takes a controller's events from the manager's own queue for that
        /// controller, not from a queue kept here.
        /// </summary>
        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId) { return Manager.GetEventQueue(controllerId); }

        // StartDriver starts the manager (the Manager field) after the licence check.
        // The OSDP reader colours are CredReaderLedColor names in the settings section OsdpColorConfig; with none set the
        // panels keep their default colour table.
        protected override void LoadAdditionalSettings()
        {
            // DriverId also forms the address prefix used by ControllerRows and by the door
            // addresses in ProcessDownloadACL.
            Manager.DriverID = DriverId;
            var colors = new OsdpColorConfig
            {
                NormalState = _functions.ReadSys1("OsdpColorConfig", "NormalState"),
                AccessGrantState = _functions.ReadSys1("OsdpColorConfig", "AccessGrantState"),
                AccessDenyState = _functions.ReadSys1("OsdpColorConfig", "AccessDenyState"),
                AccessGrantPendingPin = _functions.ReadSys1("OsdpColorConfig", "AccessGrantPendingPin"),
                UnlockedState = _functions.ReadSys1("OsdpColorConfig", "UnlockedState")
            };
            // For example, with only UnlockedState set, anySet is true and the whole object is
            // stored with the other four null or empty. With all five empty, null is stored.
            bool anySet = new[] { colors.NormalState, colors.AccessGrantState, colors.AccessDenyState, colors.AccessGrantPendingPin, colors.UnlockedState }.Any(c => !string.IsNullOrEmpty(c));
            OsdpColorConfig = anySet ? colors : null;
        }

        /// <summary>
        /// An event from a panel is consumed there once it has been processed, so the panel does not send it again.
        /// </summary>
        protected override void ExecutePostEventProcessing(UEventArgs evt, bool logged)
        {
            // The event is consumed whatever logged says. An EventID that does not parse as a
            // long, such as null or non-numeric text, is not consumed.
            if (long.TryParse(evt.EventID, out long eventId))
                Manager.ConsumeEvent(evt.ControllerID, eventId);
        }

        protected override void PollController(uint controllerId, bool startPolling)
        {
            try
            {
                // true reloads just this controller through LoadControllers, and false removes it
                // from the manager. Exceptions are logged and not rethrown, so the caller sees a
                // normal return.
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
                // null removes the controller_address filter, so every polled controller of this
                // driver is loaded.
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
                // The address filter and its @controllerId parameter are both added only when
                // onlyId has a value, so the SQL and the parameters always match. This compares
                // controller_address with the bare number, while ControllerRows matches the
                // address column against "DriverId.id".
                cmd.CommandText = "SELECT * FROM controllers WHERE driver_id = @driverId AND controller_type = '22000'" + (onlyId.HasValue ? " AND controller_address = @controllerId" : "");
                AddParameter(cmd, "@driverId", DriverId);
                if (onlyId.HasValue)
                    AddParameter(cmd, "@controllerId", onlyId.Value);
                adapter.SelectCommand = cmd;
                DataTable dt = new DataTable();
                adapter.Fill(dt);
                foreach (DataRow row in dt.Rows)
                {
                    // Rows whose poll is false are skipped, so they get no event buffer and are
                    // not registered.
                    if (!Convert.ToBoolean(row["poll"]))
                        continue;
                    uint controllerId = Convert.ToUInt32(row["controller_address"]);
                    // A null password becomes an empty string before DecryptPassword.
                    string pw = row["Password"] == DBNull.Value ? string.Empty : Convert.ToString(row["Password"]);
                    // The cast to UnityPanelType does not check whether the number is a defined
                    // member; any int is carried through as is.
                    var parameters = new Dictionary<string, object>
                    {
                        { "controllerType", (UnityPanelType)Convert.ToInt32(row["sub_controller_type"]) },
                        { "controllerPassword", DecryptPassword(pw) },
                        { "macAddress", row["mac_address"] == DBNull.Value ? string.Empty : Convert.ToString(row["mac_address"]) },
                    };
                    // The buffer is created once per controller id, so reloading the same
                    // controller keeps its existing buffer.
                    if (!EventBuffer.ContainsKey(controllerId))
                        EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                    // A null port2 becomes port 0. A null ec_1_ip_address gives an empty string,
                    // because Convert.ToString(DBNull.Value) returns empty.
                    Manager.AddController(Convert.ToString(row["ec_1_ip_address"]), Convert.ToInt32(row["port2"] == DBNull.Value ? 0 : row["port2"]), controllerId, parameters);
                }
            }
        }

        protected override void ProcessExecuteMacro(uint controllerId, int macroId) { Manager.ExecuteMacro(controllerId, macroId); }
        protected override void ProcessMaskContact(uint controllerId, ushort inputId, DoorMaskType mask) { Manager.DoorContactMasking(controllerId, inputId, mask); }
        /// <summary>
        /// Unlike ProcessMaskContact, which passes its ushort id as it is, the input id is wrapped
        /// in an Input with DeviceAddress.
        /// </summary>
        protected override void ProcessMaskInput(uint controllerId, int inputId, bool mask) { Manager.InputMasking(controllerId, new Input { DeviceAddress = inputId }, mask); }
        protected override void ProcessRebootController(uint controllerId) { Manager.RebootController(controllerId); }
        protected override void ProcessResetController(uint controllerId) { Manager.ResetController(controllerId); }
        /// <summary>
        /// The panel takes the zone of its controller's gmt_offset (an index of TimezoneDictionary) as an IANA name; a
        /// controller without one takes the host's zone.
        /// </summary>
        protected override void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer)
        {
            var rows = ControllerRows("SELECT gmt_offset FROM controllers WHERE address = @address", controllerID).Rows;
            object gmtOffset = rows.Count > 0 ? rows[0]["gmt_offset"] : null;
            // If the row exists and its gmt_offset is a key of TimezoneDictionary, the Windows
            // zone id is converted to IANA. A missing row, a DBNull value or an unknown key falls
            // back to TimeZoneInfo.Local.Id, which is passed on without that conversion.
            string timezone = gmtOffset != null && gmtOffset != DBNull.Value && TimezoneDictionary.TryGetValue(Convert.ToInt32(gmtOffset), out string windowsId)
                ? UConverter.WindowsTimeZoneToIANA(windowsId) : TimeZoneInfo.Local.Id;
            Manager.SetControllerTime(controllerID, timezone, useNtp, ntpServer);
        }
        protected override void ProcessTimeScheduleCommand(uint controllerId, uint timeScheduleId, ScheduleCommand sCommand) { Manager.TimeScheduleCommand(controllerId, timeScheduleId, sCommand); }
        protected override void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath) { Manager.UpgradeFirmware(controllerID, subcontrollerID, filePath); }

        protected override void SetDriverProperties()
        {
        }

        /// <summary>
        /// The rows of a query about one controller, its address ("driver.controller") given as @address.
        /// </summary>
        private DataTable ControllerRows(string sql, uint controllerId)
        {
            // Each call opens and disposes its own connection. The filled DataTable is
            // disconnected, so the caller can still read it after the using blocks end.
            using (DbConnection dbConn = DbFactory.CreateConnection())
            using (DbCommand cmd = DbFactory.CreateCommand())
            using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
            {
                dbConn.ConnectionString = DBConnString;
                dbConn.Open();
                cmd.Connection = dbConn;
                SetAppRole(cmd);
                cmd.CommandText = sql;
                // For example, a DriverId of 3 and a controller of 12 give "3.12". Every query
                // passed here must name its parameter @address.
                AddParameter(cmd, "@address", $"{DriverId}.{controllerId}");
                adapter.SelectCommand = cmd;
                var table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }

        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            DbParameter parameter = cmd.CreateParameter();
            parameter.ParameterName = name;
            // ADO.NET expects DBNull.Value, not null, for a SQL NULL, so null values are mapped to
            // it here.
            parameter.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(parameter);
        }
    }

    /// <summary>
    /// IS2000 model codes of the ZK panels, as the UnityPanelType that the controller carries.
    /// </summary>
    internal static class IS2ControllerType
    {
        /// <summary>
        /// Each name is an alias for an existing UnityPanelType member, so it compares directly
        /// with the panel type read from the database.
        /// </summary>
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
        /// <summary>
        /// A const string that the driver's own events use as their event code.
        /// </summary>
        public const string InitializationFailed = "DE001";
    }
}
