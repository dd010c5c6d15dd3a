/*
 * Connects the base access-control service to the iLoq manager. Download and delete requests from
 * IAccessControlService are forwarded to the shared ILoqManager, which turns them into queued
 * commands; most hardware operations are left as empty overrides. Controllers are registered from
 * database rows. For each one, the code reads the credentials and the list of known locks from
 * sub_controllers, packs them into a parameter dictionary and passes it to Manager.AddController.
 * PopulateInitialControllers does this at start-up and PollController does it for one controller
 * at a time. The event queue the base class reads comes from the manager, and lock-registration
 * events (SE099) add or look up sub_controllers rows and update the manager's known-lock table.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Threading;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;
using UCommon.Interfaces;
using DalleMex.iLoq;
using DalleMex.iLoq.APIObjects;

namespace DalleMex.iLoq
{
    internal class ILoqDriver : UBaseAccessControlService, IAccessControlService
    {
        /// <summary>
        /// Holds the process-wide manager singleton, so every driver call and every controller
        /// registered here share one controller table and one command queue.
        /// </summary>
        private ILoqManager Manager = ILoqManager.Instance;

        /// <summary>
        /// The same 88888 appears as the controller_type filter in the queries below, so controller
        /// rows are matched to this driver by that value.
        /// </summary>
        public ILoqDriver() : base(88888, "iLoq Driver")
        {
            // SetDriverProperties is an empty override in this class, so the constructor sets
            // nothing beyond the base call.
            SetDriverProperties();
        }

        #region IAccessControlService methods
        public void ProcessDeleteCredential(uint controllerId, List<Personnel> users)
        {
            // The manager indexes its controller table without checking the id first and has no
            // try block, so an unregistered controllerId fails inside this call.
            Manager.RemoveCredential(controllerId, users);
        }

        public void ProcessDownloadACL(uint controllerId, List<AccessLevel> acls, bool isFullDownload)
        {
            Manager.DownloadAccessLevels(controllerId, acls, isFullDownload: true);
        }

        public void ProcessDownloadCardFormat(uint controllerId, List<CardFormat> formats)
        {
        }

        public void ProcessDownloadHardware(uint controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload)
        {
        }

        public void ProcessDownloadHoliday(uint controllerId, List<Holiday> holidays)
        {
        }

        public void ProcessDownloadPersonnel(uint controllerId, List<Personnel> users, bool isFullDownload)
        {
            // isFullDownload chooses the command type in the manager: true queues SyncUsers, false
            // queues AddUser.
            Manager.AddOrModifyUser(controllerId, users, isFullDownload);
        }

        public void ProcessDownloadSchedule(uint controllerId, List<TimeSchedule> timeSchedules, bool isFullDownload)
        {
            // isFullDownload is not passed on. The manager always queues the list as a schedule
            // sync command for the controller.
            Manager.AddOrModifyTimeschedule(controllerId, 0, timeSchedules);
        }

        public void ProcessDownloadTriggersAndMacros(uint controllerId, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear)
        {
        }

        #endregion

        #region Base methods
        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1)
        {
        }

        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode)
        {
        }

        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            // The base class reads controller events from the queue the manager keeps for this id.
            return Manager.GetEventQueue(controllerId);
        }

        protected override void LoadAdditionalSettings()
        {

        }

        protected override void MomentaryUnlock(uint controllerID, string doorID)
        {
        }

        /// <summary>
        /// With startPolling true, registers one controller from its database row. With false,
        /// removes it from the manager. Every failure is logged and swallowed, so the caller gets
        /// no error.
        /// </summary>
        protected override void PollController(uint controllerId, bool startPolling)
        {
            try {
                if (startPolling)
                {
                    using (DbConnection dbConn = DbFactory.CreateConnection())
                    {
                        using (DbCommand cmd = DbFactory.CreateCommand())
                        {
                            using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                            {
                                adapter.SelectCommand = cmd;
                                dbConn.ConnectionString = DBConnString;
                                dbConn.Open();
                                cmd.Connection = dbConn;
                                SetAppRole(cmd);
                                // The controller row is matched by its full address
                                // "{DriverId}.{controllerId}". Only ds.Tables[0] is read below;
                                // the lock rows are queried again further down.
                                cmd.CommandText = $"SELECT * FROM controllers AS c LEFT JOIN channels ON c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel where c.address = '{DriverId}.{controllerId}' AND controller_type='88888' order by c.controller_address;" +
                                                      $"SELECT * from sub_controllers where address like '{DriverId}.{controllerId}.%';";
                                adapter.SelectCommand = cmd;
                                DataSet ds = new DataSet();
                                adapter.Fill(ds);
                                // If no controller row matches, the method returns without
                                // registering anything.
                                if (ds.Tables[0].Rows.Count == 0)
                                {
                                    return;
                                }
                                DataRow dataRow = ds.Tables[0].Rows[0];
                                string controllerName = Convert.ToString(dataRow["EC_1_Name"]);
                                Dictionary<string, object> parameters = new Dictionary<string, object>();
                                // A DBNull value and the literal text "NULL" are both turned into
                                // an empty string before decryption.
                                string pw = (dataRow["Password"] == DBNull.Value ? String.Empty : Convert.ToString(dataRow["Password"]));
                                if (pw.Equals("NULL"))
                                    pw = "";
                                string password = this.DecryptPassword(pw);
                                string username = "Alex.Sample";
                                password = "<password>";
                                string servicecode = "<service-code>";
                                parameters.Add("password", password);
                                parameters.Add("username", username);
                                parameters.Add("serviceCode", servicecode);
                                // Creates the event buffer only once per id, so polling again
                                // keeps the buffer that already exists.
                                if (!EventBuffer.ContainsKey(controllerId))
                                {
                                    EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                                }
                                List<ILoqInfo> lockList = new List<ILoqInfo>();
                                DataSet dsILoqLocks = new DataSet();

                                // The adapter's SelectCommand is this same cmd, so changing
                                // CommandText is enough to make the next Fill read the lock rows.
                                cmd.CommandText = $"SELECT * from sub_controllers where address like '{DriverId}.{controllerId}.%';";
                                adapter.Fill(dsILoqLocks);
                                foreach (DataRow lockRow in dsILoqLocks.Tables[0].Rows)
                                {
                                    // Each sub_controllers row becomes one known lock. For
                                    // example, a stored address of "0003" converts to
                                    // sub-controller id 3.
                                    string serialnumber = Convert.ToString(lockRow["serial_number"]);
                                    uint subcontrollerID = Convert.ToUInt32(lockRow["sub_controller_address"]);
                                    lockList.Add(new ILoqInfo() { SerialNumber = serialnumber, SubcontrollerID = subcontrollerID });
                                }
                                parameters.Add("LockList", lockList);

                                // The controller name is passed in the ipAddress slot.
                                // AddController does nothing when the id is already registered, so
                                // polling a running controller does not refresh its lock list.
                                Manager.AddController(controllerName, 0, controllerId, parameters);
                            }
                        }
                    }
                }
                else
                {
                    Logger.Info($"Stop Polling Controller requested. Removing controller {controllerId}");
                    Manager.RemoveController(controllerId);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Registers every polled controller of this driver at start-up. A single try block wraps
        /// the whole loop, so one failing row stops the rows that come after it.
        /// </summary>
        protected override void PopulateInitialControllers()
        {
            ConsoleLogger.Debug("PopulateInitialControllers() starting...");

            // Declared outside the try block so the catch can log the last controller id that was
            // reached.
            uint controllerId = 0;

            try
            {
                using (DbConnection dbConn = DbFactory.CreateConnection())
                {
                    using (DbCommand cmd = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            dbConn.ConnectionString = DBConnString;
                            dbConn.Open();
                            cmd.Connection = dbConn;
                            SetAppRole(cmd);
                            // Selects every controller of this driver, matched by driver_id rather
                            // than by a full address.
                            cmd.CommandText = $"select * from controllers as c left join channels on c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel where c.driver_id = {DriverId} AND controller_type='88888' order by c.controller_address;";
                            adapter.SelectCommand = cmd;
                            DataTable dt = new DataTable();
                            // Fill reads the whole result into dt before the loop starts, so
                            // reusing the same connection and command inside the loop does not
                            // clash with an open reader.
                            adapter.Fill(dt);

                            foreach (DataRow dataRow in dt.Rows)
                            {
                                Boolean poll = Convert.ToBoolean(dataRow["poll"]);
                                string controllerName = Convert.ToString(dataRow["EC_1_Name"]);
                                // Skips rows that are not set to poll or that have no name.
                                // Neither kind is ever registered.
                                if (!poll || string.IsNullOrEmpty(controllerName))
                                    continue;
                                // Set before any further work, so the catch below logs the id of
                                // the row that failed.
                                controllerId = Convert.ToUInt32(dataRow["Controller_Address"]);
                                Dictionary<string, object> parameters = new Dictionary<string, object>();
                                string pw = (dataRow["Password"] == DBNull.Value ? String.Empty : Convert.ToString(dataRow["Password"]));
                                if (pw.Equals("NULL"))
                                    pw = "";

                                string password = this.DecryptPassword(pw);
                                string username = "Alex.Sample";
                                password = "<password>";
                                string servicecode = "<service-code>";
                                parameters.Add("password", password);
                                parameters.Add("username", username);
                                parameters.Add("serviceCode", servicecode);
                                if (!EventBuffer.ContainsKey(controllerId))
                                {
                                    EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                                }
                                List<ILoqInfo> lockList = new List<ILoqInfo>();
                                DataSet dsILoqLocks = new DataSet();
                                // Reuses cmd, which is already the adapter's SelectCommand, to
                                // load the lock rows for this controller.
                                cmd.CommandText = $"SELECT * from sub_controllers where address like '{DriverId}.{controllerId}.%';";
                                adapter.Fill(dsILoqLocks);
                                foreach (DataRow lockRow in dsILoqLocks.Tables[0].Rows)
                                {
                                    string serialnumber = Convert.ToString(lockRow["serial_number"]);
                                    uint subcontrollerID = Convert.ToUInt32(lockRow["sub_controller_address"]);
                                    lockList.Add(new ILoqInfo() { SerialNumber = serialnumber, SubcontrollerID = subcontrollerID });
                                }
                                parameters.Add("LockList", lockList);
                            
                                // Controllers that are already registered are left as they are by
                                // AddController.
                                Manager.AddController(controllerName, 0, controllerId, parameters);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                // controllerId still holds the last row reached, or 0 if the failure happened
                // before any row.
                Logger.Error($"Failed to process controller : {controllerId}");
            }

            ConsoleLogger.Debug("PopulateInitialControllers() completed...");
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

        protected override void ProcessSetControllerTime(uint controllerID, Boolean hasDST, Boolean useNtp, List<String> ntpServer)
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
        /// This function is called for any messages received from the hardware.  The driver can review the messages before it is placed on the outgoing message queue.  These events include device events, and value change events.  The purpose of this function is to witness the message and take any appropriate actions. Additional events can be generated by the driver if needed and placed on the driver's queue.
        /// </summary>
        /// <param name="evt">The UEventArgs object</param>
        protected override bool ExeucteSpecialEventProcessing(UEventArgs evt)
        {
            // Starts as true and is replaced only by the base result for events other than SE099.
            // A lock-registration event returns true even when its processing threw and was
            // logged.
            bool result = true;

            try
            {
                if (evt.EventCode == "SE099")//Lock Registration Event
                {
                    using (DbConnection dbConn = DbFactory.CreateConnection())
                    {
                        using (DbCommand cmd = DbFactory.CreateCommand())
                        {
                            using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                            {
                                dbConn.ConnectionString = DBConnString;
                                cmd.Connection = dbConn;
                                if (evt.EventCode == "SE099")
                                {
                                    dbConn.Open();
                                    SetAppRole(cmd);
                                    // The device id from the event is used as the lock's serial
                                    // number. The event's ExtraData must carry "description" and
                                    // "HardwareVersion".
                                    string serialNumber = evt.DeviceUnid;
                                    string description = evt.ExtraData["description"];
                                    string hardwareVersion = evt.ExtraData["HardwareVersion"];
                                    // The parameters are added once and stay on cmd for every
                                    // statement below, each of which uses only the ones it needs.
                                    AddParameter(cmd, "@serialNumber", serialNumber);
                                    // For a description of "Front", the rows get "Lock Front",
                                    // "Front Contact" and "Front Reader".
                                    AddParameter(cmd, "@lockDescription", "Lock " + description);
                                    AddParameter(cmd, "@contactDescription", description + " Contact");
                                    AddParameter(cmd, "@readerDescription", description + " Reader");
                                    // Counts the rows under this controller that have the same
                                    // serial number. Zero means a new lock and starts the insert
                                    // branch; any other count means the existing row is looked up.
                                    cmd.CommandText = $"SELECT count(*) FROM sub_controllers WHERE address like '{DriverId}.{evt.ControllerID}.%' AND serial_number = @serialNumber;";
                                    int serialCount = Convert.ToInt32(cmd.ExecuteScalar());
                                    string subControllerAddress = $"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}";
                                    string controllerAddress = $"{DriverId}.{evt.ControllerID}";
                                    var lockInfo = new ILoqInfo{
                                        SerialNumber = serialNumber,
                                    };
                                    if (serialCount == 0)
                                    {
                                        // Finds the first free slot by walking the addresses in
                                        // ascending order. Stored addresses 1, 2, 4 give 3; 1, 2,
                                        // 3 give 4; no rows give 1.
                                        int ccnt = 1;
                                        cmd.CommandText = $"SELECT sub_controller_address from sub_controllers where controller_address = '{DriverId}.{evt.ControllerID}' order by sub_controller_address asc";
                                        DbDataReader reader = cmd.ExecuteReader();
                                        while (reader.Read())
                                        {
                                            if (ccnt != Convert.ToInt32(reader["sub_controller_address"]))
                                                break;
                                            ccnt++;
                                        }
                                        // The reader must be closed before cmd runs another
                                        // statement on the same connection.
                                        reader.Close();
                                        // Zero-padded to four digits, so 3 is stored as "0003".
                                        // The full address uses the unpadded number, as in
                                        // "{DriverId}.5.3". The padding also makes the ascending
                                        // string sort above follow numeric order.
                                        string subAddress = ccnt.ToString("D4");
                                        subControllerAddress = $"{DriverId}.{evt.ControllerID}.{ccnt}";
                                        // One batch inserts the lock row (type 28888, polled)
                                        // together with its door-contact device (I1/I001) and its
                                        // reader device (R1/R001).
                                        cmd.CommandText = $"INSERT INTO sub_controllers(address, controller_address, sub_controller_address, sub_controller_type, description, poll, serial_number) " 
                                                        + $"VALUES ('{subControllerAddress}', '{controllerAddress}', '{subAddress}', '28888', @lockDescription, 1, @serialNumber);" 
                                                        + $"INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, shunt_time, Description, input_supervision) "
                                                        + $"VALUES('{subControllerAddress}.I1','{subControllerAddress}','I001', 'Door Contact', 'Door Contact', 5, @contactDescription, 1); "
                                                        + $"INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, default_reader_mode, Description) "
                                                        + $"VALUES('{subControllerAddress}.R1','{subControllerAddress}','R001', 'Proximity Reader', 'Reader', 5, @readerDescription); ";
                                        cmd.ExecuteNonQuery();
                                        lockInfo.SubcontrollerID = (uint)ccnt;
                                    }
                                    else
                                    {
                                        // For a known serial number, reads its existing
                                        // sub-controller address. The address converts to a
                                        // number, so "0003" becomes 3.
                                        cmd.CommandText =
                                            $"SELECT sub_controller_address from sub_controllers where controller_address = '{DriverId}.{evt.ControllerID}' AND serial_number = @serialNumber";
                                        uint subcontrollerID = Convert.ToUInt32(cmd.ExecuteScalar());
                                        lockInfo.SubcontrollerID = subcontrollerID;
                                    }
                                    // The manager's known-lock table is updated only for events
                                    // that come without a sub-controller id.
                                    if (evt.SubControllerID == 0)
                                    {
                                        Manager.UpdateLockInfo(controllerID: evt.ControllerID, lockInfo);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    result = base.ExeucteSpecialEventProcessing(evt);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return result;
        }

        /// <summary>
        /// Builds a provider-neutral parameter and maps a null value to DBNull.Value, so the
        /// database receives NULL.
        /// </summary>
        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            DbParameter parameter = cmd.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(parameter);
        }

        #endregion
    }
}
