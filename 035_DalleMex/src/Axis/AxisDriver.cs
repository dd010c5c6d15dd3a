/*
 * Connects a generic access-control service to controllers managed by the shared AxisManager
 * singleton. Download calls for personnel, access levels, hardware, schedules and card formats are
 * enriched from the database or readdressed, then forwarded to the manager. Reader, relay and time
 * commands are translated into manager calls. PopulateInitialControllers and PollController read
 * connection details from the database, create each controller's event buffer and register it with
 * the manager through a property bag. Events the manager queues are reached through
 * GetControllerMessageQueue and handled in ExeucteSpecialEventProcessing, which writes firmware,
 * credential counts, statuses and the last event time back to the database.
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
using UCommon.Miscellaneous;
namespace DalleMex.Axis
{
    /// <summary>
    /// Addresses built throughout use the dotted form DriverId.controller[.sub.device]. For
    /// example, reader 1 on sub-controller 0 of controller 5 is "{DriverId}.5.0.R1". Calls to the
    /// manager identify a controller by its numeric id alone.
    /// </summary>
    internal class AxisDriver : UBaseAccessControlService, IAccessControlService
    {
        /// <summary>
        /// Static, so it is created once when the type is first used and shared by every AxisDriver
        /// instance; it is internal, so other code in the assembly can reach it too.
        /// </summary>
        internal static IniFile AxisIni = new IniFile(UConstants.LocalPath + @"\Drivers\29000.ini");
        /// <summary>
        /// Sent as the "UseUniversal" entry of every controller's property bag in PollController
        /// and PopulateInitialControllers. The setter is private, so only this class can change it.
        /// </summary>
        private bool UniversalCardFormat { get; set; }
        /// <summary>
        /// Every call that reaches a controller goes through this one AxisManager.Instance, shared
        /// by all driver instances. Per-controller state and event queues are looked up in the
        /// manager by controller id, not held in the driver.
        /// </summary>
        private AxisManager Manager = AxisManager.Instance; 

        /// <summary>
        /// SetDriverProperties runs from the constructor, after the base constructor has received
        /// the driver number and display name. The override below is empty, so nothing else is set
        /// up here.
        /// </summary>
        public AxisDriver() : base(26000, "Axis Communications Driver") 
        {
            SetDriverProperties();
        }

        /// <summary>
        /// Credentials are removed directly through the manager; no database lookup is made for
        /// deletions.
        /// </summary>
        public void ProcessDeleteCredential(UInt32 controllerId, List<Personnel> creds)
        {
            this.Manager.RemoveCredential(controllerId, creds);
        }

        /// <summary>
        /// 116 lines name doors by 008's reader channel sub*2+reader-1; the Axis controller matches the reader "R&lt;n&gt;" of
        /// "driver.controller.sub.Rn".
        /// </summary>
        public void ProcessDownloadACL(UInt32 controllerId, List<AccessLevel> acls, bool isFullDownload)
        {
            // The doors must be readdressed before the download so the manager sees reader
            // addresses rather than door indexes. Integer division picks the sub-controller and
            // the remainder picks R1 or R2. For example, door 5 on controller 3 becomes
            // "{DriverId}.3.2.R2", since 5/2 = 2 and 5%2+1 = 2. Door 0 becomes
            // "{DriverId}.3.0.R1".
            acls.AddressDoorsByIndex(door => $"{DriverId}.{controllerId}.{door / 2}.R{door % 2 + 1}");
            this.Manager.DownloadAccessLevels(controllerId, acls, isFullDownload);
        }

        public void ProcessDownloadCardFormat(UInt32 controllerId, List<CardFormat> formats)
        {
            // All formats go to the manager in one call with a fixed second argument of 0.
            this.Manager.ModifyCardFormat(controllerId, 0, formats); 
        }

        public void ProcessDownloadHardware(UInt32 controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload)
        {
            // No programmable points are collected here, so the manager always receives an empty
            // list for that parameter alongside the caller's hardware lists.
            List<Programmable> programmables = new List<Programmable>();

            this.Manager.DownloadHardware(controllerId, inputs, outputs, readers, doors, programmables, subcontrollers, isFullDownload);
        }

        /// <summary>
        /// Holidays are not sent on their own. Holiday data reaches controllers through
        /// ProcessDownloadSchedule and the subtractive-schedule command, which read the holidays
        /// table joined to the time schedules of the controller's region.
        /// </summary>
        public void ProcessDownloadHoliday(UInt32 controllerId, List<Holiday> holidays)
        {
        }

        /// <summary>
        /// Before forwarding, copies each credential's facility code from the credentials table
        /// onto the matching credential objects in users. Only non-zero codes are copied. If the
        /// lookup fails for any reason, the error is logged and the users are still sent, carrying
        /// whatever facility codes they arrived with.
        /// </summary>
        public void ProcessDownloadPersonnel(UInt32 controllerId, List<Personnel> users, bool isFullDownload)
        {
            try
            {
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlConnection.Open();
                            adapter.SelectCommand = sqlCommand;
                            sqlCommand.Connection = sqlConnection;

                            // The person ids are joined into the IN list of the query. Each
                            // returned row pairs a person with one of their credentials, so a
                            // person with three credentials yields three rows.
                            string[] personnelIds = users.Select(z => z.ID.ToString()).ToArray();
                            DataTable dt = new DataTable();
                            sqlCommand.CommandText = "SELECT a.id as perId, c.ID as credId, c.facility_code as facCode FROM personnel a JOIN credentials c ON a.id = c.record_id WHERE a.id in (" + string.Join(",", personnelIds) + ")";
                            adapter.Fill(dt);

                            foreach (DataRow dr in dt.Rows)
                            {
                                int perId = Convert.ToInt32(dr["perId"]);
                                int credId = Convert.ToInt32(dr["credId"]);
                                uint facCode = Convert.ToUInt32(dr["facCode"]);
                                // A zero facility code in the database leaves the credential's
                                // existing FacilityCode untouched rather than overwriting it with
                                // 0.
                                if (facCode != 0)
                                {
                                    // First cannot miss here, because the query returns only
                                    // persons whose ids came from users. FirstOrDefault on the
                                    // credentials allows for a credential in the database that the
                                    // caller did not send; that row is skipped.
                                    var cred = users.First(z => z.ID == perId).Credentials.FirstOrDefault(z => z.ID == credId);
                                    if(cred != null){ cred.FacilityCode = facCode; }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            // This call is outside the try, so the user download proceeds even when the
            // facility-code lookup throws part-way. In that case the users carry only the codes
            // copied before the failure.
            this.Manager.AddOrModifyUser(controllerId, users, isFullDownload); 
        }

        /// <summary>
        /// The trigger and procedure lists are not read. Instead, this call pushes the time
        /// schedule of each door strike under this controller to the manager.
        /// </summary>
        public void ProcessDownloadTriggersAndMacros(UInt32 controllerId, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear)
        {
            try
            {
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlConnection.Open();
                            adapter.SelectCommand = sqlCommand;
                            sqlCommand.Connection = sqlConnection;

                            DataTable dt = new DataTable();
                            // The LIKE pattern ends in a dot before the wildcard. So for
                            // controller 3, the pattern '{DriverId}.3.%' matches that controller's
                            // devices but not those of controller 30.
                            sqlCommand.CommandText = string.Format("SELECT address, time_schedule as schedule, device_address as deviceAddress from devices where device_type = 'Door Strike' AND Address like '{0}.{1}.%';", DriverId, controllerId);
                            adapter.Fill(dt);
                            foreach (DataRow dr in dt.Rows)
                            {
                                // The first character of device_address is skipped and the rest
                                // must parse as an unsigned integer. A null address makes the
                                // as-cast yield null, and Substring then throws. The catch below
                                // logs it, and the remaining doors are not sent.
                                uint doorID = UInt32.Parse((dr["deviceAddress"] as string).Substring(1));
                                // A door strike with no time schedule is sent with schedule 1.
                                uint schedule = Convert.ToUInt32(dr["schedule"] is DBNull ? 1 : dr["schedule"]);
                                Manager.SetDoorSchedule(controllerId, doorID, schedule);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// An output is the lock relay of the door of its number (relay n drives "Door n", as SetDoorSchedule maps them):
        /// on unlocks the door, off locks it, a pulse grants one access.
        /// </summary>
        protected override void ExecuteControlPointCommand(UInt32 controllerID, UInt32 subControllerID, String deviceAddress, RelayMode mode, Int32 pulseDuration = 1)
        {
            // Takes the run of digits at the end of the address as the relay number. For example,
            // "{DriverId}.5.0.O3" gives 3. With no trailing digits the string is empty, and
            // UInt16.Parse throws to the caller, because this method has no catch.
            var relay = UInt16.Parse(new string(deviceAddress.Reverse().TakeWhile(Char.IsDigit).Reverse().ToArray()));
            // On maps to Unlocked and Off maps to Locked. Every other RelayMode, including a
            // pulse, maps to DIR_TO_READER, which the summary above describes as a single access.
            Manager.ChangeReaderMode(controllerID, relay, mode == RelayMode.On ? ReaderMode.Unlocked : mode == RelayMode.Off ? ReaderMode.Locked : ReaderMode.DIR_TO_READER);
        }

        /// <summary>
        /// Event triggers are accepted and ignored.
        /// </summary>
        protected override void ExecuteEventTriggers(String eventCode, String address, Boolean logged)
        {
        }

        /// <summary>
        /// Translates a numeric mode code into a ReaderMode and sends it for the reader whose id is
        /// deviceID. Codes 1 to 8 and 100 are recognised. Any other code sends nothing. Parse
        /// errors are logged, not thrown.
        /// </summary>
        protected override void ExecuteReaderCommand(UInt32 controllerID, String deviceID, Int32 mode)
        {
            try
            {
                // The whole deviceID must be a plain number such as "2". Unlike
                // ExecuteControlPointCommand, this method does not extract digits from a dotted
                // address, so a full address throws here and is logged.
                var readerId = UInt16.Parse(deviceID);
                ReaderMode readerMode = ReaderMode.Undefined;
                switch (mode)
                {
                    case 1:
                        readerMode = ReaderMode.Locked;
                        break;
                    case 2:
                        readerMode = ReaderMode.UnlockedNormal;
                        break;
                    case 3:
                        readerMode = ReaderMode.FacilityCode1;
                        break;
                    case 4:
                        readerMode = ReaderMode.CardOnly;
                        break;
                    case 5:
                        readerMode = ReaderMode.CardPlusPIN;
                        break;
                    case 6:
                        readerMode = ReaderMode.SiteCode;
                        break;
                    case 7:
                        readerMode = ReaderMode.UnlockedExtended;
                        break;
                    case 8:
                        readerMode = ReaderMode.DualCredentialOnly;
                        break;
                    case 100:
                        readerMode = ReaderMode.MomentaryUnlockNormal;
                        break;
                }
                // Undefined means the code was not in the table, for example mode 9 or 0. Such
                // codes are dropped without a log entry.
                if (readerMode != ReaderMode.Undefined)
                {
                    Manager.ChangeReaderMode(controllerID, readerId, readerMode);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// The driver keeps no event queue of its own; events for a controller come from whatever
        /// queue the manager returns for that id.
        /// </summary>
        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            return Manager.GetEventQueue(controllerId);
        }

        /// <summary>
        /// Zeroes the stored status of controllers with controller_type '22000' whose address
        /// starts with DriverId. It then zeroes the STATES rows of controllers, sub-controllers and
        /// devices under controllers of that type. Each STATES row is stamped with
        /// UConstants.SqlMinDateTime. Failures are logged, and statements already executed are not
        /// undone.
        /// </summary>
        protected void ResetControllerStates()
        {
            try
            {
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlConnection.Open();
                            sqlCommand.Connection = sqlConnection;
                            // The application role is set on the command before any UPDATE runs,
                            // as in the other methods that write to the database.
                            SetAppRole(sqlCommand);
                            sqlCommand.CommandText = string.Format("UPDATE CONTROLLERS SET cstatus ='{0}' WHERE address like '{1}%' AND controller_type = '22000'", 0, DriverId);
                            sqlCommand.ExecuteNonQuery();
                            // The three STATES updates walk down the hierarchy: first the
                            // controllers' own addresses, then their sub-controllers through
                            // controller_address, then devices through sub_controller_address.
                            sqlCommand.CommandText = "UPDATE STATES SET state = 0, last_updated='" + UConstants.SqlMinDateTime + "' WHERE address IN (SELECT c.address from controllers c where controller_type = '22000')";
                            sqlCommand.ExecuteNonQuery();
                            sqlCommand.CommandText = "UPDATE STATES SET state = 0, last_updated='" + UConstants.SqlMinDateTime + "' WHERE address IN (SELECT sc.address FROM sub_controllers sc JOIN controllers c ON sc.controller_address = c.address WHERE c.controller_type = '22000')";
                            sqlCommand.ExecuteNonQuery();
                            sqlCommand.CommandText = "UPDATE STATES SET state = 0, last_updated='" + UConstants.SqlMinDateTime + "' WHERE address IN (SELECT d.address FROM devices d join sub_controllers sc ON d.sub_controller_address = sc.address JOIN controllers c ON sc.controller_address = c.address WHERE c.controller_type = '22000')";
                            sqlCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// No settings beyond those of the base class are loaded.
        /// </summary>
        protected override void LoadAdditionalSettings()
        {

        }

        /// <summary>
        /// doorID is passed unchanged as the reader id, so it must be a plain number for the
        /// UInt16.Parse in ExecuteReaderCommand. Code 100 becomes MomentaryUnlockNormal there.
        /// </summary>
        protected override void MomentaryUnlock(UInt32 controllerID, String doorID)
        {
            //Convert a door unlock to a mode change
            this.ExecuteReaderCommand(controllerID, doorID, 100);
        }

        /// <summary>
        /// With startPolling true, ensures an event buffer exists and reads this controller's row
        /// and its LastReceivedEvent property. If the row is found, the controller is registered
        /// with the manager. With false, the controller is removed from the manager only. Unlike
        /// PopulateInitialControllers, neither the poll column nor an empty panel name is checked
        /// before registering.
        /// </summary>
        protected override void PollController(UInt32 controllerId, Boolean startPolling)
        {
            try
            {
                if (startPolling)
                {
                    // The buffer is created before the database read, so it exists even when the
                    // controller row is missing. The ContainsKey check means repeated start
                    // requests reuse the existing buffer.
                    if (!this.EventBuffer.ContainsKey(controllerId))
                    {
                        this.EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                    }

                    using (DbConnection dbConnection = DbFactory.CreateConnection())
                    {
                        using (DbCommand sqlCommand = DbFactory.CreateCommand())
                        {
                            using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                            {
                                adapter.SelectCommand = sqlCommand;
                                dbConnection.ConnectionString = DBConnString;
                                dbConnection.Open();
                                sqlCommand.Connection = dbConnection;
                                this.SetAppRole(sqlCommand);
                                // Two statements are sent as one batch, and DataSet.Fill puts
                                // their results into Tables[0] and Tables[1] in that order. The
                                // condition on sc.sub_controller_address in the WHERE clause means
                                // a controller with no '0000' sub-controller row returns no row,
                                // and then nothing is registered.
                                sqlCommand.CommandText = string.Format("select * from controllers as c left join channels on c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel left join sub_controllers as sc ON c.address = sc.controller_address where c.address = '{0}.{1}'  AND sc.sub_controller_address = '0000' order by c.controller_address;", DriverId, controllerId)
                                    + string.Format("SELECT address, propName, stringVal FROM hardware_properties WHERE address = '{0}.{1}' AND propName = 'LastReceivedEvent';", DriverId, controllerId);

                                DataSet ds = new DataSet();
                                adapter.Fill(ds);

                                DataTable dataTableController = ds.Tables[0];
                                DataTable dataTableLastReceivedEvent = ds.Tables[1];
                                if (dataTableController.Rows.Count > 0)
                                {
                               
                                    // Fixed to true, so a missing port defaults to 443 and the
                                    // "useSsl" property is always true.
                                    bool useSSL = true;
                                    DataRow row = dataTableController.Rows[0];
                                    uint cId = Convert.ToUInt32(row["Controller_Address"]);
                                    string panelName = Convert.ToString(row["EC_1_Name"]);
                                    string ipAddress = Convert.ToString(row["ec_1_ip_address"]);
                                    // A null password becomes an empty string before decryption,
                                    // so DecryptPassword never receives DBNull.
                                    string encryptedPassWord = (row["Password"] == DBNull.Value) ? String.Empty : Convert.ToString(row["Password"]);
                                    string pw = DecryptPassword(encryptedPassWord);
                                    // The port comes from the port2 column, and a null there falls
                                    // back to 443.
                                    int port = Convert.ToInt32(row["port2"] == DBNull.Value ? (useSSL ? 443 : 80) : row["port2"]);

                                    Dictionary<String, object> properties = new Dictionary<string, object>();
                                    // The controller type is read from the joined '0000'
                                    // sub-controller row, not from the controllers table.
                                    int controllerType = Convert.ToInt32(row["sub_controller_type"]);
                                    // This value is written by the UpdateLockLastEventTime case of
                                    // ExeucteSpecialEventProcessing in
                                    // UConstants.UTC_DATE_FORMAT_STRING format. If no property row
                                    // exists, an empty string is passed.
                                    var lastEventRow = dataTableLastReceivedEvent.AsEnumerable().FirstOrDefault(x => ((string)x["Address"]).Equals(String.Format("{0}.{1}", DriverId, controllerId)));
                                    string lastEventTime = lastEventRow == null ? String.Empty : lastEventRow["stringval"] as string; 
                                    // The keys are matched by the manager with the dictionary's
                                    // default comparer, which is ordinal and case-sensitive. So
                                    // "useSsl" and "UseUniversal" must be spelled exactly as the
                                    // manager expects.
                                    properties.Add("controllerType", controllerType);
                                    properties.Add("useSsl", useSSL);
                                    properties.Add("password", pw);
                                    properties.Add("LastReceivedEvent", lastEventTime);
                                    properties.Add("UseUniversal", UniversalCardFormat);
                                    // The controller is registered by its EC_1_Name value and the
                                    // port; ipAddress is not part of this call.
                                    Manager.AddController(panelName, port, controllerId, properties);
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Only the manager's registration is removed. The EventBuffer entry stays, so
                    // a later start request reuses it.
                    Logger.Info("Stop Polling Controller requested. Removing controller {0}", controllerId);
                    Manager.RemoveController(controllerId);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// At startup, loads every controller of this driver together with all LastReceivedEvent
        /// properties under the driver's address prefix. An event buffer is created for every
        /// controller row. Only controllers with poll set and a non-empty panel name are registered
        /// with the manager.
        /// </summary>
        protected override void PopulateInitialControllers()
        {
            uint cId = 0;
            try
            {
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlConnection.Open();
                            sqlCommand.Connection = sqlConnection;
                            this.SetAppRole(sqlCommand);
                            // As in PollController, the two result sets arrive as Tables[0] and
                            // Tables[1] of one DataSet. Here the controllers are filtered by
                            // driver_id instead of by a single address.
                            sqlCommand.CommandText = string.Format("select * from controllers as c left join channels on c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel left join sub_controllers as sc ON c.address = sc.controller_address where c.driver_id = {0} AND sc.sub_controller_address = '0000' order by c.controller_address;", DriverId) 
                                + string.Format("SELECT address, propName, stringVal FROM hardware_properties WHERE address LIKE '{0}.%' AND propName = 'LastReceivedEvent';", DriverId);

                            adapter.SelectCommand = sqlCommand;
                            DataSet ds = new DataSet();
                            adapter.Fill(ds);

                            DataTable dataTableController = ds.Tables[0];
                            DataTable dataTableLastReceivedEvent = ds.Tables[1];
                            if (dataTableController.Rows.Count > 0)
                            {
                                // The catch wraps the whole loop. A conversion error on one row,
                                // such as a null poll or sub_controller_type value, throws
                                // InvalidCastException from Convert and stops processing of every
                                // later row. Rows before it stay registered.
                                foreach (DataRow dr in dataTableController.Rows)
                                {
                                    bool useSSL = true;
                                    cId = Convert.ToUInt32(dr["Controller_Address"]);
                                    // The port is taken from the baud_rate column. A null falls
                                    // back to 443 here, and a stored 0 is replaced just below.
                                    int port = Convert.ToInt32((dr["baud_rate"] == DBNull.Value) ? 443 : dr["baud_rate"]);
                                    string panelName = Convert.ToString(dr["EC_1_Name"]);

                                    Dictionary<String, Object> properties = new Dictionary<string, object>();

                                    // For example, baud_rate 0 becomes 443 because useSSL is true,
                                    // while 8443 is kept as is.
                                    if (port == 0)
                                    {
                                        port = useSSL ? 443 : 80;
                                    }

                                    bool poll = Convert.ToBoolean(dr["poll"]);

                                    int controllerType = Convert.ToInt32(dr["sub_controller_type"]);
                                    string encryptedPassWord = (dr["Password"] == DBNull.Value) ? String.Empty : Convert.ToString(dr["Password"]);
                                    // A password stored as the literal text "NULL" is treated like
                                    // a database null and decrypted as an empty string.
                                    if(encryptedPassWord.Equals("NULL"))
                                    {
                                        encryptedPassWord = "";
                                    }

                                    string pw = DecryptPassword(encryptedPassWord);
                                    // Matched by exact address against all property rows loaded
                                    // for the driver. For example, controller 7 looks for
                                    // "{DriverId}.7", so the property of controller 70 is not
                                    // picked up.
                                    var lastEventRow = dataTableLastReceivedEvent.AsEnumerable().FirstOrDefault(x => ((string)x["Address"]).Equals(String.Format("{0}.{1}", DriverId, cId)));
                                    string lastEventTime = lastEventRow == null ? String.Empty : lastEventRow["stringval"] as string;

                                    properties.Add("controllerType", controllerType);
                                    properties.Add("useSsl", useSSL);
                                    properties.Add("password", pw);
                                    properties.Add("UseUniversal", UniversalCardFormat);
                                    properties.Add("LastReceivedEvent", lastEventTime);
                                    // Buffers are created even for controllers that are not polled
                                    // or have no panel name, so they exist if PollController
                                    // starts them later.
                                    if (!this.EventBuffer.ContainsKey(cId))
                                    {
                                        this.EventBuffer.Add(cId, new ControllerEventBuffer(cId));
                                    }

                                    if (poll && !String.IsNullOrEmpty(panelName))
                                    {
                                        this.Manager.AddController(panelName, port, cId, properties);
                                    }
                                }
                            }



                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Macro execution, masking, reboot and reset requests are accepted and ignored; none of
        /// them reaches the manager.
        /// </summary>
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

        /// <summary>
        /// Looks up the controller's gmt_offset index, turns it into a time zone name and sends it
        /// to the manager with the NTP settings. A query failure is logged and no time command is
        /// sent.
        /// </summary>
        protected override void ProcessSetControllerTime(UInt32 controllerID, Boolean hasDST, Boolean useNtp, List<String> ntpServer)
        {
            try
            {
                // ExecuteScalar returns null when no controller row matches, and
                // Convert.ToInt32(null) is 0. So a missing row selects "GMT-1100". A database null
                // comes back as DBNull, which makes the conversion throw; the catch below then
                // logs it.
                int tID = Int32.MinValue;
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlConnection.Open();
                            sqlCommand.Connection = sqlConnection;
                            SetAppRole(sqlCommand);
                            sqlCommand.CommandText = string.Format("select gmt_offset from controllers where address = '{0}.{1}'", DriverId, controllerID);
                            tID = Convert.ToInt32(sqlCommand.ExecuteScalar());
                            sqlCommand.CommandText = string.Format("SELECT poll from controllers where address = '{0}.{1}'", DriverId, controllerID);
                            Convert.ToInt32(sqlCommand.ExecuteScalar());
                            Convert.ToInt32(sqlCommand.ExecuteScalar());

                        }

                    }
                }

                string tzID = string.Empty;
                // Indexes 0 to 57 map mostly to IANA zone names, with a few fixed-offset labels.
                // For example, 5 gives "America/Chicago". Any other index leaves tzID empty, and
                // the empty name is still sent.
                switch (tID)
                {
                    case 0:
                        tzID = "GMT-1100";
                        break;
                    case 1:
                        tzID = "Pacific/Honolulu";
                        break;
                    case 2:
                        tzID = "America/Anchorage";
                        break;
                    case 3:
                        tzID = "America/Los_Angeles";
                        break;
                    case 4:
                        tzID = "America/Denver";
                        break;
                    case 5:
                        tzID = "America/Chicago";
                        break;
                    case 6:
                        tzID = "America/Mexico_City";
                        break;
                    case 7:
                        tzID = "America/Bogota";
                        break;
                    case 8:
                        tzID = "America/New_York";
                        break;
                    case 9:
                        tzID = "America/Caracas";
                        break;
                    case 10:
                        tzID = "America/Asuncion";
                        break;
                    case 11:
                        tzID = "America/Santiago";
                        break;
                    case 12:
                        tzID = "America/Halifax";
                        break;
                    case 13:
                        tzID = "America/La_Paz";
                        break;
                    case 14:
                        tzID = "America/St_Johns";
                        break;
                    case 15:
                        tzID = "America/Sao_Paulo";
                        break;
                    case 16:
                        tzID = "GMT-0200";
                        break;
                    case 17:
                        tzID = "Atlantic/Azores";
                        break;
                    case 18:
                        tzID = "Atlantic/Cape_Verde";
                        break;
                    case 19:
                        tzID = "Europe/London";
                        break;
                    case 20:
                        tzID = "Europe/Berlin";
                        break;
                    case 21:
                        tzID = "Europe/Belgrade";
                        break;
                    case 22:
                        tzID = "Europe/Athens";
                        break;
                    case 23:
                        tzID = "Europe/Istanbul";
                        break;
                    case 24:
                        tzID = "Europe/Helsinki";
                        break;
                    case 25:
                        tzID = "Africa/Cairo";
                        break;
                    case 26:
                        tzID = "Asia/Jerusalem";
                        break;
                    case 27:
                        tzID = "Africa/Harare";
                        break;
                    case 28:
                        tzID = "Asia/Beirut";
                        break;
                    case 29:
                        tzID = "Asia/Damascus";
                        break;
                    case 30:
                        tzID = "Europe/Moscow";
                        break;
                    case 31:
                        tzID = "Asia/Riyadh";
                        break;
                    case 32:
                        tzID = "Asia/Baghdad";
                        break;
                    case 33:
                        tzID = "Asia/Tehran";
                        break;
                    case 34:
                        tzID = "Asia/Muscat";
                        break;
                    case 35:
                        tzID = "Asia/Kabul";
                        break;
                    case 36:
                        tzID = "Asia/Karachi";
                        break;
                    case 37:
                        tzID = "Asia/Tashkent";
                        break;
                    case 38:
                        tzID = "Asia/Calcutta";
                        break;
                    case 39:
                        tzID = "Asia/Katmandu";
                        break;
                    case 40:
                        tzID = "Asia/Novosibirsk";
                        break;
                    case 41:
                        tzID = "Asia/Rangoon";
                        break;
                    case 42:
                        tzID = "Asia/Bangkok";
                        break;
                    case 43:
                        tzID = "Asia/Shanghai";
                        break;
                    case 44:
                        tzID = "Australia/Perth";
                        break;
                    case 45:
                        tzID = "Asia/Tokyo";
                        break;
                    case 46:
                        tzID = "Asia/Seoul";
                        break;
                    case 47:
                        tzID = "Australia/Darwin";
                        break;
                    case 48:
                        tzID = "Australia/Adelaide";
                        break;
                    case 49:
                        tzID = "Australia/Sydney";
                        break;
                    case 50:
                        tzID = "Pacific/Guadalcanal";
                        break;
                    case 51:
                        tzID = "Pacific/Auckland";
                        break;
                    case 52:
                        tzID = "Pacific/Fiji";
                        break;
                    case 53:
                        tzID = "Asia/Kamchatka";
                        break;
                    case 54:
                        tzID = "GMT+1200";
                        break;
                    case 55:
                        tzID = "Pacific/Apia";
                        break;
                    case 56:
                        tzID = "Pacific/Tongatapu";
                        break;
                    case 57:
                        tzID = "America/Phoenix";
                        break;
                }

                this.Manager.SetControllerTime(controllerID, tzID, useNtp, ntpServer);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Schedule commands go straight to the manager without a database lookup.
        /// </summary>
        protected override void ProcessTimeScheduleCommand(UInt32 controllerId, UInt32 timeScheduleId, ScheduleCommand sCommand)
        {
            this.Manager.TimeScheduleCommand(controllerId, timeScheduleId, sCommand);
        }

        /// <summary>
        /// Firmware upgrades are accepted and ignored.
        /// </summary>
        protected override void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath)
        {
        }

        /// <summary>
        /// Empty, so the constructor's call to it has no effect.
        /// </summary>
        protected override void SetDriverProperties()
        {

        }

        /// <summary>
        /// Handles the event codes this driver produces and passes the rest to the base class. The
        /// result starts as true and stays true when a handler throws, because the catch only logs.
        /// The connection is opened only in the SE099 and CREDSTAT cases, which write through the
        /// command. The status cases use UpdateStatus and InsertOrUpdateHardwareProperty instead.
        /// </summary>
        protected override bool ExeucteSpecialEventProcessing(UEventArgs evt)
        {
            bool processed = true;
            try
            {
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlCommand.Connection = sqlConnection;
                            switch (evt.EventCode)
                            {
                                case "SE099":

                                    // Get MAC
                                    string macAddr = evt.ExtraData["MacAddress"];
                                    string fwVersion = evt.ExtraData["FirmwareVersion"];
                                    string serialNumber = evt.ExtraData["SerialNumber"];
                                    string controllerAddress = String.Format("{0}.{1}", DriverId, evt.ControllerID);
                                    sqlConnection.Open();
                                    SetAppRole(sqlCommand);
                                    // Parameters are used here instead of string formatting, so
                                    // values such as the firmware text go to the database as data.
                                    // AddParameter turns a null value into DBNull.
                                    sqlCommand.CommandText = "UPDATE Controllers SET firmware=@firmware, ec_1_physical_address=@macAddress, serial_number=@serialNumber WHERE address=@address";
                                    AddParameter(sqlCommand, "@firmware", fwVersion);
                                    AddParameter(sqlCommand, "@macAddress", macAddr);
                                    AddParameter(sqlCommand, "@serialNumber", serialNumber);
                                    AddParameter(sqlCommand, "@address", controllerAddress);

                                    sqlCommand.ExecuteNonQuery();
                                    break;
                                case "SE200":
                                    // Input status. For example, controller 5, sub-controller 0
                                    // and device 3 give "{DriverId}.5.0.I3". Data2 must parse as
                                    // an unsigned integer, or the catch logs the event and the
                                    // status is not updated.
                                    string rIP = String.Format("{0}.{1}.{2}.I{3}", DriverId, evt.ControllerID, evt.SubControllerID, evt.DeviceID);
                                    uint value = uint.Parse(evt.Data2);
                                    this.UpdateStatus(rIP, evt.EventCode, evt.EventTime, value);
                                    break;
                                case "SE201":
                                    // Output status, built the same way as input status but with
                                    // the "O" prefix. ExecuteControlPointCommand reads the
                                    // trailing number of this form back as the relay.
                                    string outIP = String.Format("{0}.{1}.{2}.O{3}", DriverId, evt.ControllerID, evt.SubControllerID, evt.DeviceID);
                                    uint val1 = uint.Parse(evt.Data2);
                                    this.UpdateStatus(outIP, evt.EventCode, evt.EventTime, val1);
                                    break;
                                // Records the time of the latest received event as the
                                // controller's LastReceivedEvent hardware property. PollController
                                // and PopulateInitialControllers read it back when registering the
                                // controller.
                                case "UpdateLockLastEventTime":
                                    string cAddress = String.Format("{0}.{1}", DriverId, evt.ControllerID);
                                    Logger.Debug(string.Format("Controller {0} -  Updating hardware_properties LastReceivedEvent = {1}", evt.ControllerID, evt.EventTime.ToString(UConstants.UTC_DATE_FORMAT_STRING)));
                                    InsertOrUpdateHardwareProperty(cAddress, "LastReceivedEvent", evt.EventTime.ToString(UConstants.UTC_DATE_FORMAT_STRING), null);
                                    processed = true;
                                    break;
                                // The eight reader status codes share one handler. Each writes the
                                // reader's address with the reader's own DeviceID as the status
                                // value.
                                case "RI901":
                                case "RI902":
                                case "RI903":
                                case "RI904":
                                case "RI905":
                                case "RI906":
                                case "RI907":
                                case "RI908":
                                    string ra = String.Format("{0}.{1}.{2}.R{3}", DriverId, evt.ControllerID, evt.SubControllerID, evt.DeviceID);
                                    this.UpdateStatus(ra, evt.EventCode, evt.EventTime, evt.DeviceID);
                                    break;
                                // Stores the controller's reported credential count. The count is
                                // passed as the string from ExtraData and converted by the
                                // database.
                                case "CREDSTAT":
                                    string cardCountAddress = string.Format("{0}.{1}", DriverId, evt.ControllerID);
                                    string credentialCount = evt.ExtraData["NumCredentials"];
                                    sqlConnection.Open();
                                    SetAppRole(sqlCommand);
                                    sqlCommand.CommandText = "UPDATE Controllers SET cards_loaded = @cardsLoaded WHERE address = @address";
                                    AddParameter(sqlCommand, "@cardsLoaded", credentialCount);
                                    AddParameter(sqlCommand, "@address", cardCountAddress);
                                    sqlCommand.ExecuteNonQuery();
                                    break;
                                default:
                                    // Only codes not listed above reach the base class, whose
                                    // result becomes the return value.
                                    processed = base.ExeucteSpecialEventProcessing(evt);
                                    break;
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.Error(ex, String.Format("ExeucteSpecialEventProcessing() : Controller{0} - Error processing event [{1}]", evt.ControllerID, evt.ToString()));
            }
            return processed;

        }

        /// <summary>
        /// Adds a named parameter to the command. A null value becomes DBNull.Value, which is how
        /// ADO.NET represents an SQL NULL. Parameters accumulate on the command, so each command
        /// should be filled only once.
        /// </summary>
        private static void AddParameter(DbCommand command, string name, object value)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? (object)DBNull.Value;
            command.Parameters.Add(parameter);
        }

        /// <summary>
        /// splitString[0] must be a numeric command id. Only COMMAND_PROGRAM_SUBTRACTIVE_SCHEDULE
        /// is handled, and it returns true. Non-numeric or other ids return false so the caller can
        /// try elsewhere. This method has no catch, so parse and database errors propagate to the
        /// caller.
        /// </summary>
        protected override bool ExecuteSpecialCommandProcessing(string[] splitString)
        {
            bool procecessed = true;
            int commandId = -1;
            if (Int32.TryParse(splitString[0], out commandId))
            {
                switch (commandId)
                {
                    case (int)UIPCCommands.COMMAND_PROGRAM_SUBTRACTIVE_SCHEDULE:
                        // The controller id is read from the third field, splitString[2]; a
                        // shorter array throws IndexOutOfRangeException.
                        uint controllerId = uint.Parse(splitString[2]);

                        List<SubtractiveSchedule> addSchedules = new List<SubtractiveSchedule>();
                        List<SubtractiveSchedule> subtractSchedules = new List<SubtractiveSchedule>();
                        
                        using (DbConnection sqlConnection = DbFactory.CreateConnection())
                        {
                            using (DbCommand sqlCommand = DbFactory.CreateCommand())
                            {
                                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                                {
                                    sqlConnection.ConnectionString = DBConnString;
                                    sqlConnection.Open();
                                    sqlCommand.Connection = sqlConnection;

                                    sqlCommand.CommandText = String.Format("SELECT region_id FROM regions WHERE address = '{0}.{1}'", DriverId, controllerId);

                                    // A controller without a regions row yields null from
                                    // ExecuteScalar, which converts to region 0.
                                    int regionId = Convert.ToInt32(sqlCommand.ExecuteScalar());

                                    // The join is on region alone, so every qualifying
                                    // time-schedule row is paired with every qualifying holiday of
                                    // the region. Two schedule rows and three holidays give six
                                    // rows. Schedule rows with an end_time of '0000' or empty, and
                                    // holidays with an empty date or a zero holiday_type, are
                                    // excluded.
                                    sqlCommand.CommandText = String.Format("SELECT * FROM timeschedules a INNER JOIN holidays b ON a.region_id = b.region_id WHERE a.region_id = {0} AND end_time <> '0000' AND end_time <> '' AND b.holiday_date <> '' AND b.holiday_type > 0", regionId);
                                    
                                    adapter.SelectCommand = sqlCommand;
                                    DataTable dt = new DataTable();
                                    adapter.Fill(dt);
                                    
                                    foreach (DataRow dr in dt.Rows)
                                    {
                                        //get the info from the row.
                                        var timeScheduleId = Convert.ToInt32(dr["timeschedule_id"]);
                                        var tHolidayDate = Convert.ToDateTime(dr["holiday_date"]);
                                        var tHolidayDuration = Convert.ToInt32(dr["holiday_duration"]);
                                        var tStartTime = Convert.ToInt32(dr["begin_Time"]);
                                        var tStopTime = Convert.ToInt32(dr["end_time"]);
                                        var tInterval = Convert.ToInt32(dr["interval"]);
                                        var tDescription = Convert.ToString(dr["description"]);
                                        int tHolidayId = Convert.ToInt32(dr["holiday_id"]);
                                        var tHoliday = Convert.ToInt32(dr["holiday"]);
                                        var tHolidayType = Convert.ToInt32(dr["holiday_type"]);

                                        //Determine if exists whether it's additive or subtractive
                                        SubtractiveSchedule schedule = null;
                                        // True when any of the low eight bits is set in both the
                                        // schedule's holiday mask and the holiday's type. For
                                        // example, a holiday mask of 0x05 with type 0x04 shares
                                        // bit 0x04 and goes to subtractSchedules. A mask of 0x02
                                        // with type 0x01 shares no bit and goes to addSchedules.
                                        if (((tHoliday & 0x01) == 0x01 && (tHolidayType & 0x01) == 0x01)
                                        || ((tHoliday & 0x02) == 0x02 && (tHolidayType & 0x02) == 0x02)
                                        || ((tHoliday & 0x04) == 0x04 && (tHolidayType & 0x04) == 0x04)
                                        || ((tHoliday & 0x08) == 0x08 && (tHolidayType & 0x08) == 0x08)
                                        || ((tHoliday & 0x10) == 0x10 && (tHolidayType & 0x10) == 0x10)
                                        || ((tHoliday & 0x20) == 0x20 && (tHolidayType & 0x20) == 0x20)
                                        || ((tHoliday & 0x40) == 0x40 && (tHolidayType & 0x40) == 0x40)
                                        || ((tHoliday & 0x80) == 0x80 && (tHolidayType & 0x80) == 0x80))
                                        {
                                            // Controlling schedule subtracts Expiring
                                            schedule = subtractSchedules.FirstOrDefault(x => x.ScheduleID == timeScheduleId);
                                            // Find-or-create by schedule id, so rows for the same
                                            // schedule merge into one SubtractiveSchedule in the
                                            // subtractive list.
                                            if (schedule == null)
                                            {
                                                schedule = new SubtractiveSchedule() { ScheduleID = timeScheduleId };
                                                subtractSchedules.Add(schedule);
                                            }
                                        }
                                        else
                                        {
                                            // Controlling schedule adds to ALL
                                            schedule = addSchedules.FirstOrDefault(x => x.ScheduleID == timeScheduleId);
                                            // The same merge is done for the additive list, which
                                            // is kept separate; a schedule id can appear in both
                                            // lists if different holidays fall on different sides.
                                            if (schedule == null)
                                            {
                                                schedule = new SubtractiveSchedule() { ScheduleID = timeScheduleId };
                                                addSchedules.Add(schedule);
                                            }
                                        }

                                        //Determine holiday exists and if not add it
                                        SubtractiveHoliday holiday = schedule.Holidays.FirstOrDefault(x => x.HolildayID == tHolidayId);
                                        if (holiday == null)
                                        {
                                            // EndDate is the start date plus the duration in days,
                                            // so a duration of 3 ends three days after the start.
                                            // NumberOfDays keeps the same duration.
                                            holiday = new SubtractiveHoliday()
                                            {
                                                HolildayID = tHolidayId,
                                                StartDate = tHolidayDate,
                                                EndDate = tHolidayDate.AddDays(tHolidayDuration),
                                                NumberOfDays = tHolidayDuration
                                            };
                                            schedule.Holidays.Add(holiday);
                                        }

                                        //Create time interval and configure it then add to the holiday
                                        TimeInterval interval = new TimeInterval()
                                        {
                                            StartTime = tStartTime,
                                            StopTime = tStopTime
                                        };
                                        holiday.Intervals.Add(interval);
                                    }

                                    // Both lists are sent in one call, even when either or both
                                    // are empty.
                                    Manager.AddOrModifySubtractiveSchedule(controllerId, subtractSchedules, addSchedules);
                                }
                            }
                        }
                        break;
                    default:
                        procecessed = false;
                        break;
                }
            }
            else
            {
                procecessed = false;
            }

            return procecessed;
        }

        /// <summary>
        /// Delegates to base.ProcessSingleEvent and logs any exception it throws instead of letting
        /// it reach the caller.
        /// </summary>
        protected override void ProcessSingleEvent(UEventArgs msg)
        {
            try
            {
                
                using (var conn = DbFactory.CreateConnection())
                {
                    using (var cmd = DbFactory.CreateCommand())
                    {
                        using (var adapter = DbFactory.CreateDataAdapter())
                        {
                            conn.ConnectionString = DBConnString;
                            cmd.Connection = conn;

                            
                            base.ProcessSingleEvent(msg);

                            String controllerId = String.Format("{0}.{1}", DriverId, msg.ControllerID);
                            conn.ConnectionString = DBConnString;
                            cmd.Connection = conn;
                        }
                    }
                }
                
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Builds subtractive schedules from the region's time schedules and holidays, then sends
        /// them to the manager together with the caller's timeSchedules. Only rows whose masks
        /// share a bit are collected. Rows without a shared bit are skipped here, whereas
        /// ExecuteSpecialCommandProcessing collects them as additive schedules.
        /// </summary>
        public void ProcessDownloadSchedule(uint controllerId, List<TimeSchedule> timeSchedules, bool isFullDownload)
        {
            List<SubtractiveSchedule> subtractiveSchedules = new List<SubtractiveSchedule>();
            try
            {
                using (DbConnection sqlConnection = DbFactory.CreateConnection())
                {
                    using (DbCommand sqlCommand = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            sqlConnection.ConnectionString = DBConnString;
                            sqlConnection.Open();
                            sqlCommand.Connection = sqlConnection;

                            string regSql = string.Format("SELECT region_id FROM regions WHERE address = '{0}.{1}'", DriverId, controllerId);
                            sqlCommand.CommandText = regSql;
                            // A missing regions row gives region 0, as ExecuteScalar's null
                            // converts to 0.
                            int regionId = Convert.ToInt32(sqlCommand.ExecuteScalar());

                            string sql = string.Format("SELECT * FROM timeschedules a INNER JOIN holidays b ON a.region_id = b.region_id WHERE a.region_id = {0} AND end_time <> '0000' AND end_time <> '' AND b.holiday_date <> '' AND b.holiday_type > 0", regionId);
                            sqlCommand.CommandText = sql;
                            adapter.SelectCommand = sqlCommand;
                            DataTable dt = new DataTable();
                            adapter.Fill(dt);
                            foreach (DataRow dr in dt.Rows)
                            {
                                //get the info from the row.
                                var timeScheduleId = Convert.ToInt32(dr["timeschedule_id"]);
                                var tHolidayDate = Convert.ToDateTime(dr["holiday_date"]);
                                var tHolidayDuration = Convert.ToInt32(dr["holiday_duration"]);

                                var tStartTime = Convert.ToInt32(dr["begin_Time"]);
                                var tStopTime = Convert.ToInt32(dr["end_time"]);
                                var tInterval = Convert.ToInt32(dr["interval"]);
                                var tDescription = Convert.ToString(dr["description"]);
                                int tHolidayId = Convert.ToInt32(dr["holiday_id"]);

                                var tHoliday = Convert.ToInt32(dr["holiday"]);
                                var tHolidayType = Convert.ToInt32(dr["holiday_type"]);

                                SubtractiveSchedule schedule = null;
                                // Uses the same shared-bit test as
                                // ExecuteSpecialCommandProcessing. For example, mask 0x10 with
                                // type 0x30 matches on 0x10.
                                if (((tHoliday & 0x01) == 0x01 && (tHolidayType & 0x01) == 0x01)
                                || ((tHoliday & 0x02) == 0x02 && (tHolidayType & 0x02) == 0x02)
                                || ((tHoliday & 0x04) == 0x04 && (tHolidayType & 0x04) == 0x04)
                                || ((tHoliday & 0x08) == 0x08 && (tHolidayType & 0x08) == 0x08)
                                || ((tHoliday & 0x10) == 0x10 && (tHolidayType & 0x10) == 0x10)
                                || ((tHoliday & 0x20) == 0x20 && (tHolidayType & 0x20) == 0x20)
                                || ((tHoliday & 0x40) == 0x40 && (tHolidayType & 0x40) == 0x40)
                                || ((tHoliday & 0x80) == 0x80 && (tHolidayType & 0x80) == 0x80))
                                {
                                    // Controlling schedule subtracts Expiring
                                    schedule = subtractiveSchedules.FirstOrDefault(x => x.ScheduleID == timeScheduleId);
                                    if (schedule == null)
                                    {
                                        schedule = new SubtractiveSchedule() { ScheduleID = timeScheduleId };
                                        subtractiveSchedules.Add(schedule);
                                    }

                                    //Determine holiday exists and if not add it
                                    SubtractiveHoliday holiday = schedule.Holidays.FirstOrDefault(x => x.HolildayID == tHolidayId);
                                    if (holiday == null)
                                    {
                                        holiday = new SubtractiveHoliday()
                                        {
                                            HolildayID = tHolidayId,
                                            StartDate = tHolidayDate,
                                            EndDate = tHolidayDate.AddDays(tHolidayDuration),
                                            NumberOfDays = tHolidayDuration
                                        };
                                        schedule.Holidays.Add(holiday);
                                    }

                                    //Create time interval and configure it then add to the holiday
                                    TimeInterval interval = new TimeInterval()
                                    {
                                        StartTime = tStartTime,
                                        StopTime = tStopTime
                                    };
                                    holiday.Intervals.Add(interval);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            
            // This call is outside the try, so the time schedules are downloaded even if the
            // holiday query fails. In that case the subtractive list holds only what was built
            // before the error, and may be empty.
            Manager.AddOrModifyTimeschedule(controllerId, 0, timeSchedules, subtractiveSchedules, isFullDownload);


        }
    }
}
