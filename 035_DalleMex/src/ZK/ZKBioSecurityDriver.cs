/*
 * Drives ZKBioSecurity servers through the shared ZKManager and keeps the database's
 * sub-controller rows in step with the doors those servers report. At start, or when polling
 * starts for one controller, AddControllers reads each polled controllers row with its known doors
 * and each door's stored last event time, then registers them with the manager. Door commands
 * become a sub-controller address plus a door mode. Personnel, holiday, schedule and access-level
 * downloads go straight to the manager; credential deletes are first rebuilt from the credentials
 * table. SE099 events create the rows for a newly reported door, and UpdateLockLastEventTime
 * events store the time that AddControllers reads back.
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

namespace DalleMex.ZK
{
    /// <summary>
    /// Driver 20000: one ZKBioSecurity server per controllers row (EC_1_IP_Address, port2, password = the access
    /// token). Each server door is one sub-controller of that row (sub_controllers.serial_number holds the server's
    /// door id) with a door contact I1 and a reader R1. Command-file jobs are handed to the shared ZKManager.
    /// </summary>
    internal class ZKBioSecurityDriver : UBaseAccessControlService, IAccessControlService
    {
        /// <summary>
        /// Every manager call in this driver goes through this one instance, taken from
        /// ZKManager.Instance when the driver is built.
        /// </summary>
        private ZKManager Manager = ZKManager.Instance;

        public ZKBioSecurityDriver() : base(20000, "ZKBioSecurity Driver")
        {
            SetDriverProperties();
        }

        #region IAccessControlService methods
        /// <summary>
        /// 2305 lines name the removed credentials, while the server keeps all of a person's cards on one record: each
        /// person is handed on with the credentials still on record less the removed ones (none left: the person goes).
        /// </summary>
        public void ProcessDeleteCredential(uint controllerId, List<Personnel> users)
        {
            // Gets one entry per distinct user, even when none of that user's credentials remain,
            // so the manager receives a person with an empty credential list.
            var remaining = new List<Personnel>();
            using (DbConnection dbConn = DbFactory.CreateConnection())
            using (DbCommand cmd = DbFactory.CreateCommand())
            {
                dbConn.ConnectionString = DBConnString;
                dbConn.Open();
                cmd.Connection = dbConn;
                SetAppRole(cmd);
                // The query text is set once; only the @personnelId value changes from user to
                // user.
                cmd.CommandText = "SELECT id, credential_number FROM credentials WHERE record_id = @personnelId ORDER BY id";
                foreach (var user in users.Distinct())
                {
                    // A fresh Personnel carrying only the ID, so no other field of the incoming
                    // user is passed on.
                    var person = new Personnel { ID = user.ID };
                    // Without this clear, each pass would add another @personnelId parameter to
                    // the same command.
                    cmd.Parameters.Clear();
                    AddParameter(cmd, "@personnelId", user.ID);
                    using (DbDataReader reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            int credentialId = Convert.ToInt32(reader["id"]);
                            // Credentials listed on the incoming user are the removed ones and are
                            // left out. Example: the record holds ids 11, 12 and 13 and the user
                            // lists 12, so the person goes on with 11 and 13.
                            if (!user.Credentials.Any(c => c.ID == credentialId))
                                person.AddCredential(new AccessCredential { ID = credentialId, CardNumber = Convert.ToUInt64(reader["credential_number"]) });
                        }
                    }
                    remaining.Add(person);
                }
            }
            // A single manager call for all users, made after the connection has closed.
            Manager.RemoveCredential(controllerId, remaining);
        }

        /// <summary>
        /// The command file names doors by their index on the controller (0 = first door); the ZK controller matches
        /// reader addresses, so door index n becomes the reader of lock n + 1 ("driver.controller.n+1.R1").
        /// </summary>
        public void ProcessDownloadACL(uint controllerId, List<AccessLevel> acls, bool isFullDownload)
        {
            // Example: door index 0 on controller 7 becomes "{DriverId}.7.1.R1", and index 2
            // becomes "{DriverId}.7.3.R1".
            acls.AddressDoorsByIndex(door => $"{DriverId}.{controllerId}.{door + 1}.R1");
            Manager.DownloadAccessLevels(controllerId, acls, isFullDownload);
        }

        public void ProcessDownloadCardFormat(uint controllerId, List<CardFormat> formats)
        {
        }

        public void ProcessDownloadHardware(uint controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload)
        {
        }

        public void ProcessDownloadHoliday(uint controllerId, List<Holiday> holidays)
        {
            Manager.AddOrModifyHoliday(controllerId, holidays);
        }

        public void ProcessDownloadPersonnel(uint controllerId, List<Personnel> users, bool isFullDownload)
        {
            Manager.AddOrModifyUser(controllerId, users, isFullDownload);
        }

        public void ProcessDownloadSchedule(uint controllerId, List<TimeSchedule> timeSchedules, bool isFullDownload)
        {
            Manager.AddOrModifyTimeschedule(controllerId, 0, timeSchedules, isFullDownload);
        }

        public void ProcessDownloadTriggersAndMacros(uint controllerId, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear)
        {
        }
        #endregion

        #region Base methods
        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1)
        {
        }

        /// <summary>
        /// The server only opens a door for a while or closes it: mode 2 (unlock) opens, mode 1 (lock) closes.
        /// </summary>
        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode)
        {
            // Any other mode is ignored without a log entry.
            if (mode == 1 || mode == 2)
            {
                Manager.ChangeDoorMode(controllerID, SubcontrollerOf(doorID), mode == 2 ? ReaderMode.Open : ReaderMode.Locked);
            }
        }

        protected override void MomentaryUnlock(uint controllerID, string doorID)
        {
            // Sends the same Open mode as an unlock through ExecuteReaderCommand; nothing here
            // schedules a relock.
            Manager.ChangeDoorMode(controllerID, SubcontrollerOf(doorID), ReaderMode.Open);
        }

        /// <summary>
        /// "controller.sub.R1" or "driver.controller.sub.R1" give the part before the device; a plain number is 008's
        /// reader channel sub*2+reader-1, so "2" (sub 1, R1) gives "1".
        /// </summary>
        private static string SubcontrollerOf(string deviceAddress)
        {
            // Examples: "5.3.R1" and "20000.5.3.R1" both give "3", since the part before the last
            // one is taken. A string with no dot that is not a number makes int.Parse throw.
            var parts = deviceAddress.Split('.');
            return parts.Length >= 2 ? parts[parts.Length - 2] : (int.Parse(deviceAddress) / 2).ToString();
        }

        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            // Events for the controller come from the queue the manager keeps for it.
            return Manager.GetEventQueue(controllerId);
        }

        protected override void LoadAdditionalSettings()
        {
        }

        protected override void PollController(uint controllerId, bool startPolling)
        {
            if (startPolling)
            {
                // Registers only this controller; AddControllers skips every other row.
                AddControllers(controllerId);
            }
            else
            {
                Logger.Info($"Stop Polling Controller requested. Removing controller {controllerId}");
                // Only the manager entry is removed; the event buffer created in AddControllers
                // stays.
                Manager.RemoveController(controllerId);
            }
        }

        protected override void PopulateInitialControllers()
        {
            AddControllers(null);
        }

        /// <summary>
        /// Hands every polled controllers row of this driver (or only the one asked for) to the manager, with the
        /// doors already known for it and the time of the last event read from each.
        /// </summary>
        private void AddControllers(uint? onlyController)
        {
            // Declared outside the try so the catch can name the controller that failed; it stays
            // 0 if the failure comes before the first row.
            uint controllerId = 0;
            try
            {
                using (DbConnection dbConn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                {
                    dbConn.ConnectionString = DBConnString;
                    dbConn.Open();
                    cmd.Connection = dbConn;
                    SetAppRole(cmd);
                    adapter.SelectCommand = cmd;
                    cmd.CommandText = "SELECT controller_address, EC_1_IP_Address, port2, password, poll FROM controllers WHERE driver_id = @driverId ORDER BY controller_address";
                    AddParameter(cmd, "@driverId", DriverId);
                    DataTable controllers = new DataTable();
                    // The whole controller list is loaded before the loop, so the same command can
                    // be reused for the door query of each row.
                    adapter.Fill(controllers);

                    foreach (DataRow row in controllers.Rows)
                    {
                        controllerId = Convert.ToUInt32(row["controller_address"]);
                        string ipAddress = Convert.ToString(row["EC_1_IP_Address"]);
                        // Skips rows for other controllers when one is asked for, rows with poll
                        // off, and rows without an IP address.
                        if ((onlyController.HasValue && onlyController != controllerId) || !Convert.ToBoolean(row["poll"]) || string.IsNullOrEmpty(ipAddress))
                            continue;
                        // A null port2 gives port 80.
                        int port = row["port2"] == DBNull.Value ? 80 : Convert.ToInt32(row["port2"]);
                        string pw = row["password"] == DBNull.Value ? string.Empty : Convert.ToString(row["password"]);
                        // The literal text "NULL" in the column is treated like a null password.
                        if (pw.Equals("NULL"))
                            pw = string.Empty;

                        // Drops @driverId before the command is rewritten for the door query; the
                        // next row clears @controller again here.
                        cmd.Parameters.Clear();
                        // The LEFT JOIN still returns doors with no stored event; their stringval
                        // is null, so TryParse fails and LastEventTime is left unset.
                        cmd.CommandText = "SELECT s.sub_controller_address, s.serial_number, h.stringval FROM sub_controllers s LEFT JOIN hardware_properties h ON h.address = s.address AND h.propname = 'LastReceivedEvent' WHERE s.controller_address = @controller";
                        // sub_controllers rows belong to the controller through the
                        // "driver.controller" form of its address.
                        AddParameter(cmd, "@controller", $"{DriverId}.{controllerId}");
                        DataTable doors = new DataTable();
                        adapter.Fill(doors);
                        var lockList = new List<ZKLockInfo>();
                        foreach (DataRow door in doors.Rows)
                        {
                            // serial_number holds the server's door id, and sub_controller_address
                            // is the local number used in device addresses.
                            var lockInfo = new ZKLockInfo { ControllerID = controllerId, DoorID = Convert.ToString(door["serial_number"]), SubcontrollerAddress = Convert.ToUInt32(door["sub_controller_address"]) };
                            if (DateTime.TryParse(Convert.ToString(door["stringval"]), out DateTime lastEvent))
                                lockInfo.LastEventTime = lastEvent;
                            lockList.Add(lockInfo);
                        }

                        // The stored password is decrypted before it goes to the manager.
                        var parameters = new Dictionary<string, object> { { "password", DecryptPassword(pw) }, { "LockList", lockList } };
                        // A buffer is made only the first time a controller id is seen, so polling
                        // again does not replace it.
                        if (!EventBuffer.ContainsKey(controllerId))
                        {
                            EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                        }
                        Manager.AddController(ipAddress, port, controllerId, parameters);
                    }
                }
            }
            catch (Exception ex)
            {
                // Because the try wraps the whole loop, one failing row also stops every row after
                // it.
                Logger.Error(ex);
                Logger.Error($"Failed to process controller : {controllerId}");
            }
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

        /// <summary>
        /// SE099 reports a server door: a door not yet known under its controller becomes the next free
        /// sub-controller with a door contact (I1) and a reader (R1), and the manager learns its address.
        /// UpdateLockLastEventTime keeps the time of the door's newest event, read back at the next start.
        /// </summary>
        protected override bool ExeucteSpecialEventProcessing(UEventArgs evt)
        {
            // Other event codes get the base class's handling.
            if (evt.EventCode != "SE099" && evt.EventCode != "UpdateLockLastEventTime")
                return base.ExeucteSpecialEventProcessing(evt);

            try
            {
                if (evt.EventCode == "UpdateLockLastEventTime")
                {
                    // The address has the form "driver.controller.sub". The yyyy-MM-dd HH:mm:ss
                    // text is what DateTime.TryParse in AddControllers turns back into
                    // LastEventTime.
                    InsertOrUpdateHardwareProperty($"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}", "LastReceivedEvent", evt.EventTime.ToString("yyyy-MM-dd HH:mm:ss"), null);
                    return true;
                }

                using (DbConnection dbConn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                {
                    dbConn.ConnectionString = DBConnString;
                    dbConn.Open();
                    cmd.Connection = dbConn;
                    SetAppRole(cmd);
                    string controllerAddress = $"{DriverId}.{evt.ControllerID}";
                    // Without a Description in ExtraData, the server's door id names the new rows.
                    string description = evt.ExtraData.ContainsKey("Description") ? evt.ExtraData["Description"] : evt.DeviceUnid;
                    // All parameters are added once up front; the lookup, the listing and the
                    // inserts all run on this one command.
                    AddParameter(cmd, "@controller", controllerAddress);
                    AddParameter(cmd, "@doorId", evt.DeviceUnid);
                    AddParameter(cmd, "@lockDescription", "Lock " + description);
                    AddParameter(cmd, "@contactDescription", description + " Contact");
                    AddParameter(cmd, "@readerDescription", description + " Reader");
                    cmd.CommandText = "SELECT sub_controller_address FROM sub_controllers WHERE controller_address = @controller AND serial_number = @doorId";
                    object known = cmd.ExecuteScalar();
                    uint subAddress;
                    // A door already stored under this controller keeps its sub-controller number.
                    if (known != null && known != DBNull.Value)
                    {
                        subAddress = Convert.ToUInt32(known);
                    }
                    else
                    {
                        cmd.CommandText = "SELECT sub_controller_address FROM sub_controllers WHERE controller_address = @controller ORDER BY sub_controller_address";
                        var used = new List<uint>();
                        using (DbDataReader reader = cmd.ExecuteReader())
                        {
                            while (reader.Read())
                                used.Add(Convert.ToUInt32(reader["sub_controller_address"]));
                        }
                        // Takes the lowest free number from 1 up. Example: used 1, 2 and 4 gives
                        // 3.
                        subAddress = 1;
                        while (used.Contains(subAddress))
                            subAddress++;
                        string address = $"{controllerAddress}.{subAddress}";
                        AddParameter(cmd, "@address", address);
                        // Stored zero-padded to four digits, so 3 becomes "0003".
                        AddParameter(cmd, "@subAddress", subAddress.ToString("D4"));
                        AddParameter(cmd, "@contact", address + ".I1");
                        AddParameter(cmd, "@reader", address + ".R1");
                        // One batch writes the sub-controller, with serial_number set to the door
                        // id so the lookup above finds it next time, its door contact I1 with a 5
                        // shunt time, and its reader R1.
                        cmd.CommandText = "INSERT INTO sub_controllers(address, controller_address, sub_controller_address, description, poll, serial_number) VALUES (@address, @controller, @subAddress, @lockDescription, 1, @doorId);"
                                        + "INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, shunt_time, Description, input_supervision) VALUES (@contact, @address, 'I001', 'Door Contact', 'Door Contact', 5, @contactDescription, 1);"
                                        + "INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, default_reader_mode, Description) VALUES (@reader, @address, 'R001', 'Proximity Reader', 'Reader', 5, @readerDescription);";
                        cmd.ExecuteNonQuery();
                    }

                    // The manager is told only when the sub-controller number carried by the event
                    // differs from the stored one.
                    if (evt.SubControllerID != subAddress)
                    {
                        Manager.UpdateLockInfo(evt.ControllerID, new ZKLockInfo { ControllerID = evt.ControllerID, DoorID = evt.DeviceUnid, SubcontrollerAddress = subAddress });
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged; the event still counts as handled.
                Logger.Error(ex);
            }
            return true;
        }

        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            DbParameter parameter = cmd.CreateParameter();
            parameter.ParameterName = name;
            // A null value is sent as DBNull.Value.
            parameter.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(parameter);
        }
        #endregion
    }
}
