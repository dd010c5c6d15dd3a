/*
 * Runs a driver service for web-based video-management servers. It loads controller rows from the
 * database into the shared WebVideoManager, turns text commands into camera-list and polling
 * requests, and writes what the servers report back to the database. At start-up, each controllers
 * row, joined to its channel and merged with its hardware_properties rows, becomes a parameter set
 * for Manager.AddController; a pol command repeats this for one controller or removes it. Events
 * handed to ProcessSingleEvent first go through ExeucteSpecialEventProcessing, which stores
 * discovered servers, cameras and properties. Only when that returns false does the usual
 * description lookup, status update, logging and e-mail run.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using UCommon;
using UCommon.Base;
using UCommon.Enum;

namespace DalleMex.Video
{
    /// <summary>
    /// Loads the controller rows whose driver_id equals its DriverId and hands the ones with a
    /// recognised model to the shared manager.
    /// </summary>
    internal class WebVideoDriver : UBaseService
    {
        /// <summary>
        /// The shared singleton from WebVideoManager.Instance, so the controllers and database
        /// settings it holds are common to every code path that reaches that instance.
        /// </summary>
        WebVideoManager Manager = WebVideoManager.Instance;

        /// <summary>
        /// Copies DbFactory and DBConnString into the manager before any controller exists, so that
        /// controllers built later by AddController can use the database. The Chilkat HTTP
        /// component is unlocked here and the outcome is only logged, at warning level either way,
        /// so start-up continues even when unlocking fails.
        /// </summary>
        public WebVideoDriver() : base(30300, "Web Video Driver")
        {
            Chilkat.Http http = new Chilkat.Http();
            Manager.DbFactory = DbFactory;
            Manager.DBConnectionString = DBConnString;
            bool success = http.UnlockComponent("CHILKAT_UNLOCK_CODE_PLACEHOLDER");
            Logger.Warn((success) ? "Chilkat successfully unlocked" : "Chilkat not successfully unlocked");
        }

        /// <summary>
        /// Adds a provider-neutral named parameter to cmd; a null value is replaced by DBNull.Value
        /// so that it reaches the database as SQL NULL.
        /// </summary>
        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            var parameter = cmd.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(parameter);
        }

        /// <summary>
        /// Handles a batch of text commands, one per string. Each string is split with
        /// REGEX_SPLITTER. A line whose first token parses as an integer is skipped,
        /// ExecuteDriverCommand is tried next and ends handling when it returns true, and only then
        /// are the local verbs matched case-insensitively. A single try encloses the whole loop, so
        /// the first command that throws (for example pol with a missing or non-numeric id) is
        /// logged with its text, and every later command in the batch is dropped.
        /// </summary>
        protected override void ExecuteCommand(List<string> commandData)
        {
            string currentCommand = string.Empty;

            try
            {
                foreach (string command in commandData)
                {
                    currentCommand = command;  //save this off so if we have trouble, we know what command caused the problem.

                    using (var conn = DbFactory.CreateConnection())
                    using (var cmd = DbFactory.CreateCommand())
                    using (var adapter = DbFactory.CreateDataAdapter())
                    {
                        //split out command data into array.
                        string[] commandDataArray = REGEX_SPLITTER.Split(command);
                        if (int.TryParse(commandDataArray[0], out _))
                        {
                            continue;
                        }
                        else if (ExecuteDriverCommand(commandDataArray))
                        {
                            continue;
                        }
                        // cameralist <id> queues a camera-list request for a controller already
                        // registered with the manager. pol <id> <flag> starts polling only when
                        // the flag is exactly "1" and removes the controller for any other value,
                        // so the tokens pol, 7, 0 stop controller 7.
                        string sCmd = commandDataArray[0].ToLower();
                        switch (sCmd)
                        {
                            case "cameralist":
                                {
                                    uint controllerId = uint.Parse(commandDataArray[1]);
                                    Manager.GetCameraList(controllerId);
                                }
                                break;
                            case "pol":
                                {
                                    uint controllerId = uint.Parse(commandDataArray[1]);
                                    bool startPolling = commandDataArray[2].Equals("1") ? true : false;
                                    PollController(controllerId, startPolling);
                                }
                                break;
                        }
                    }
                    currentCommand = string.Empty;
                }
            }
            catch (Exception x)
            {
                Logger.Error(x, "Could not process command : " + currentCommand + "\n");
            }
        }

        /// <summary>
        /// Overridden with an empty body, so no licence check runs for this driver.
        /// </summary>
        protected override void LicenseCheck()
        {
            //nothign here.
        }

        /// <summary>
        /// The order of steps matters. Handlers are attached before Manager.Start so that events
        /// raised while controllers load are handled. LocalDriverPath is set before
        /// CommandFolderPath is derived from it. Controllers are populated before the command
        /// watcher starts, so a cameralist command finds its controller registered. Finally, an
        /// HS001 event with Source Driver and ControllerID equal to DriverId announces the start
        /// through the driver's own event path.
        /// </summary>
        public override void StartDriver()
        {
            Logger.Info(string.Format("Starting {0} - Driver ID :{1}...", DriverName, DriverId));
            DriverEventAvailable += HandleSingleEvent; //Drivers event, not controller event
            Manager.ManagerEventAvailable += HandleSingleEvent;
            Manager.ControllerEventAvailable += HandleControllerEventList;
            Manager.DebugEventAvailable += HandleDebugEvent;

            // With DriverId 12 this becomes <LocalPath>\Data\Drivers\12, and commands are then
            // read from its Commands subfolder.
            LocalDriverPath = $"{UConstants.LocalPath}\\Data\\Drivers\\{DriverId}";
            Manager.Start();
            PopulateInitialControllers();
            CommandFolderPath = LocalDriverPath + "\\Commands\\";
            StartCommandWatcher();

            var evt = new UEventArgs();
            evt.Source = EventSource.Driver;
            evt.EventCode = "HS001"; //driver start code;
            evt.EventTime = DateTime.Now;
            evt.ControllerID = (uint)DriverId;

            OnDriverEventAvailable(evt);
        }

        /// <summary>
        /// Stops the manager, which disconnects every registered controller, then sends the stop
        /// message, detaches the driver event handler and sets StopService. An exception at any
        /// step is logged, and the remaining steps, including setting StopService, are skipped.
        /// </summary>
        public override void StopDriver()
        {
            Logger.Info("WebVideoDriver - Stop has been called");
            try
            {
                Manager.Stop();
                DriverStopMessage();
                DriverEventAvailable -= HandleSingleEvent;
                StopService = true;
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }
        #region PopulateControllers
        /// <summary>
        /// Loads every controller of this driver together with its channel row and registers each
        /// with the manager. The LEFT JOIN keeps controllers that have no channel; the match is on
        /// driver_id and on controller_address cast to an integer. For each row it builds the
        /// dictionary AddController reads: controllerModel, username taken from card_format1, and
        /// the decrypted password. One try covers the whole loop, so a failing row stops every
        /// later row from loading.
        /// </summary>
        protected void PopulateInitialControllers()
        {
            try
            {
                using (var conn = DbFactory.CreateConnection())
                using (var command = DbFactory.CreateCommand())
                using (var adapter = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = DBConnString;
                    conn.Open();

                    command.Connection = conn;
                    SetAppRole(command);
                    command.CommandText = $"SELECT * FROM controllers AS c LEFT JOIN CHANNELS ON c.driver_id = channels.driver_id AND CAST(c.controller_address AS INT) = channels.Channel WHERE c.driver_id = '{DriverId}';";
                    adapter.SelectCommand = command;
                    DataTable dt = new DataTable();
                    adapter.Fill(dt);

                    foreach (DataRow dr in dt.Rows)
                    {
                        var parameters = new Dictionary<string, object>();

                        uint controllerId = Convert.ToUInt32(dr["Controller_Address"]);
                        string name = Convert.ToString(dr["EC_1_Name"]);
                        string EC1PhysicalAddress = Convert.ToString(dr["ec_1_physical_address"]);
                        string model = Convert.ToString(dr["Model"]);
                        string password = Convert.ToString(dr["password"]);
                        string decryptedPassword = DecryptPassword(password);
                        string ipAddress = Convert.ToString(dr["address"]);
                        string username = Convert.ToString(dr["card_format1"]);
                        VmsType cameraType = VmsType.UNKNOWN;
                        // Model text is matched case-insensitively to a VMS type. Any other value,
                        // including an empty or NULL Model (Convert.ToString gives ""), leaves
                        // UNKNOWN; such a row still gets an event buffer but is never handed to
                        // the manager.
                        switch (model.ToLower())
                        {
                            case "arcules":
                                cameraType = VmsType.Arcules;
                                break;
                            case "vast":
                                cameraType = VmsType.VivotekVast;
                                break;
                            case "vortex":
                                cameraType = VmsType.VivotekVortex;
                                break;
                            case "wisenet":
                                cameraType = VmsType.HanwhaWisenet;
                                break;
                        }
                        // Start-up always passes port 0, while PollController reads port2 and
                        // falls back to 443 when it is NULL.
                        int port = 0;
                        parameters.Add("controllerModel", cameraType);
                        parameters.Add("username", username);
                        parameters.Add("password", decryptedPassword);

                        // adapter.SelectCommand is still this same command object, so changing
                        // CommandText makes the next Fill run the property query. Parameters is
                        // cleared because each loop pass adds @address again. Property rows are
                        // merged by name after the three fixed keys, so a property named
                        // controllerModel, username or password replaces that key. Any extra key,
                        // such as AccessToken, becomes visible to AddController.
                        var dt2 = new DataTable();
                        command.CommandText = "SELECT * FROM hardware_properties WHERE ADDRESS = @address;";
                        command.Parameters.Clear();
                        AddParameter(command, "@address", ipAddress);
                        adapter.Fill(dt2);
                        foreach (DataRow dr2 in dt2.Rows)
                        {
                            string propName = Convert.ToString(dr2["propName"]);
                            string intVal = Convert.ToString(dr2["stringval"]);
                            parameters[propName] = intVal;
                        }
                        // Every row gets an event buffer keyed by controller ID before the model
                        // check, and an existing buffer is kept, so loading the same ID twice adds
                        // no duplicate.
                        if (!EventBuffer.ContainsKey(controllerId))
                        {
                            EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                        }

                        if (cameraType != VmsType.UNKNOWN)
                        {
                            // The EC_1_Name column is what reaches the manager's ipAddress
                            // parameter, and the numeric Controller_Address is used as the
                            // controller ID.
                            Manager.AddController(name, port, controllerId, parameters);
                        }
                    }
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }

        /// <summary>
        /// Starting polling repeats the start-up load for one controller, found by its address
        /// DriverId.controllerId (DriverId 5 and id 7 give '5.7'). Stopping only logs the request
        /// and asks the manager to remove the controller. Any exception in either branch is logged
        /// and swallowed.
        /// </summary>
        protected override void PollController(uint controllerId, bool startPolling)
        {
            try
            {
                if (startPolling)
                {
                    using (var conn = DbFactory.CreateConnection())
                    using (var cmd = DbFactory.CreateCommand())
                    using (var sdr = DbFactory.CreateDataAdapter())
                    {
                        conn.ConnectionString = DBConnString;
                        cmd.Connection = conn;
                        conn.Open();
                        SetAppRole(cmd);
                        string controllerAddress = $"{DriverId}.{controllerId}";
                        cmd.CommandText = $"select * from controllers as c left join channels on c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel where c.address = '{controllerAddress}';";
                        sdr.SelectCommand = cmd;
                        DataTable dt = new DataTable();
                        sdr.Fill(dt);

                        if (dt.Rows.Count > 0)
                        {
                            var parameters = new Dictionary<string, object>();
                            // When several joined rows match, only the first is used; when none
                            // match, nothing is added and nothing is logged.
                            DataRow dr = dt.Rows[0];
                            uint cId = Convert.ToUInt32(dr["Controller_Address"]);
                            string name = Convert.ToString(dr["EC_1_Name"]);
                            string EC1PhysicalAddress = Convert.ToString(dr["ec_1_physical_address"]);
                            string model = Convert.ToString(dr["Model"]);
                            string username = Convert.ToString(dr["card_format1"]);
                            // The stored password is read as at start-up ("~~~" marks a hidden one).
                            string decryptedPassword = DecryptPassword(Convert.ToString(dr["password"]));
                            VmsType cameraType = VmsType.UNKNOWN;
                            switch (model.ToLower())
                            {
                                case "arcules":
                                    cameraType = VmsType.Arcules;
                                    break;
                                case "vast":
                                    cameraType = VmsType.VivotekVast;
                                    break;
                                case "vortex":
                                    cameraType = VmsType.VivotekVortex;
                                    break;
                                case "wisenet":
                                    cameraType = VmsType.HanwhaWisenet;
                                    break;
                            }
                            // A NULL port2 becomes 443; any other value is converted, so
                            // non-numeric text throws and is logged by the outer catch.
                            int port = Convert.ToInt32(dr["port2"] == DBNull.Value ? 443 : dr["port2"]);
                            parameters.Add("controllerModel", cameraType);
                            parameters.Add("username", username);
                            parameters.Add("password", decryptedPassword);

                            // Same hardware_properties merge as at start-up, keyed by the row's
                            // address column, with the cleared parameter list reused on the same
                            // command.
                            var dt2 = new DataTable();
                            cmd.CommandText = "SELECT * FROM hardware_properties WHERE ADDRESS = @address;";
                            cmd.Parameters.Clear();
                            AddParameter(cmd, "@address", Convert.ToString(dr["address"]));
                            sdr.Fill(dt2);
                            foreach (DataRow dr2 in dt2.Rows)
                            {
                                string propName = Convert.ToString(dr2["propName"]);
                                string intVal = Convert.ToString(dr2["stringval"]);
                                parameters[propName] = intVal;
                            }
                            // The buffer and the manager entry are keyed by the requested
                            // controllerId, which is the same key a later pol stop passes to
                            // RemoveController.
                            if (!EventBuffer.ContainsKey(controllerId))
                            {
                                EventBuffer.Add(controllerId, new ControllerEventBuffer(controllerId));
                            }
                            if (cameraType != VmsType.UNKNOWN)
                            {
                                Manager.AddController(name, port, controllerId, parameters);
                            }
                        }
                    }
                }
                else
                {
                    Logger.Info("Stop Polling Controller requested. Removing controller {0}", controllerId);
                    Manager.RemoveController(controllerId);
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }
        #endregion


        /// <summary>
        /// Stores what the video servers report and tells the caller whether the event is fully
        /// handled. UpdateProperty, DO199 and SE099 return true, so ProcessSingleEvent skips its
        /// usual logging for them; every other code returns whatever the base class decides. retVal
        /// starts true and an exception does not reset it, so a failed special event also counts as
        /// handled. When an INSERT text had been built, it is logged along with the error.
        /// </summary>
        protected override bool ExeucteSpecialEventProcessing(UEventArgs evt)
        {
            bool retVal = true;
            string queryString = string.Empty;
            try
            {
                using (var conn = DbFactory.CreateConnection())
                using (var cmd = DbFactory.CreateCommand())
                using (var sdr = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = DBConnString;
                    cmd.Connection = conn;

                    string str = evt.EventCode;
                    string address;
                    switch (str)
                    {
                        // Upserts each ExtraData key as a hardware_properties row under the
                        // controller's address. A COUNT of zero selects INSERT, otherwise UPDATE,
                        // and the same three parameters serve both statements. For DriverId 5,
                        // ControllerID 7 and ExtraData {AccessToken: t}, the row (5.7,
                        // AccessToken, t) is what the next AddController for that controller reads
                        // back.
                        case "UpdateProperty":
                            {
                                address = $"{DriverId}.{evt.ControllerID}";
                                conn.Open();
                                foreach (var prop in evt.ExtraData.Keys)
                                {
                                    var value = evt.ExtraData[prop];
                                    cmd.Parameters.Clear();
                                    AddParameter(cmd, "@address", address);
                                    AddParameter(cmd, "@propName", prop);
                                    AddParameter(cmd, "@value", value);
                                    cmd.CommandText = "SELECT COUNT(*) FROM hardware_properties WHERE address = @address AND propName = @propName;";
                                    if (Convert.ToInt32(cmd.ExecuteScalar()) == 0)
                                    {
                                        cmd.CommandText = "INSERT INTO hardware_properties (address, propname, stringval) VALUES (@address, @propName, @value);";
                                    }
                                    else
                                    {
                                        cmd.CommandText = "UPDATE hardware_properties SET stringval = @value WHERE address = @address AND propName = @propName;";
                                    }
                                    cmd.ExecuteNonQuery();
                                }
                            }
                            break;

                        case "DO199":
                            {
                                string description = evt.ExtraData["description"];
                                string id = evt.ExtraData.ContainsKey("siteId") ? evt.ExtraData["siteId"] : string.Empty;
                                string macId = id;
                                address = $"{DriverId}.{evt.ControllerID}";
                                conn.Open();
                                cmd.Parameters.Clear();
                                AddParameter(cmd, "@macId", macId);
                                cmd.CommandText = "SELECT sub_controller_address from sub_controllers where address='" + address + "' AND mac_id = @macId;";
                                if (cmd.ExecuteScalar() == DBNull.Value)
                                {
                                    int i = 0;
                                    cmd.CommandText = $"SELECT sub_controller_address from sub_controllers where controller_address = '{DriverId}.{evt.ControllerID}' order by sub_controller_address asc";
                                    DbDataReader dr = cmd.ExecuteReader();
                                    while (dr.Read())
                                    {
                                        if (i != Convert.ToInt32(dr["sub_controller_address"]))
                                            break;
                                        i++;
                                    }
                                    dr.Close();
                                    string subControllerAddress = $"{i:D4}";
                                    address = $"{DriverId}.{evt.ControllerID}.{subControllerAddress}";
                                }
                            }
                            break;

                        // SE099 is split by the event's source. The manager reports the server
                        // itself, which updates controllers. A controller reports an entry stored
                        // in sub_controllers. A sub-controller reports a camera stored in devices.
                        case "SE099":
                            switch (evt.Source)
                            {
                                case EventSource.Manager:
                                    {
                                        // The physical address is always overwritten with
                                        // DeviceUnid. The description is written only when
                                        // ExtraData carries a non-empty one, so an absent
                                        // description keeps the stored text.
                                        conn.Open();
                                        string description = evt.ExtraData.ContainsKey("description") ? evt.ExtraData["description"] : null;
                                        cmd.Parameters.Clear();
                                        AddParameter(cmd, "@description", description);
                                        AddParameter(cmd, "@physicalAddress", evt.DeviceUnid);
                                        if (string.IsNullOrEmpty(description))
                                        {
                                            cmd.CommandText = string.Format("UPDATE controllers set ec_1_physical_address = @physicalAddress WHERE address = '{0}.{1}';", DriverId, evt.ControllerID);
                                        }
                                        else
                                        {
                                            cmd.CommandText = string.Format("UPDATE controllers set description=@description, ec_1_physical_address = @physicalAddress WHERE address = '{0}.{1}';", DriverId, evt.ControllerID);
                                        }
                                        cmd.ExecuteNonQuery();
                                    }
                                    break;
                                case EventSource.Controller:
                                    {
                                        string readerDescription = evt.ExtraData["description"];
                                        string cameraSerialNumber = evt.DeviceUnid;
                                        conn.Open();
                                        cmd.Parameters.Clear();
                                        AddParameter(cmd, "@serialNumber", cameraSerialNumber);
                                        AddParameter(cmd, "@description", readerDescription);
                                        // An entry whose serial is already stored as comms_setup
                                        // under this controller ends the case at once; the break
                                        // below leaves the switch, not a loop.
                                        cmd.CommandText = string.Format("SELECT COUNT(*) from sub_controllers WHERE address like '{0}.{1}.%' AND comms_setup = @serialNumber;", DriverId, evt.ControllerID);
                                        int count = Convert.ToInt32(cmd.ExecuteScalar());
                                        string controllerAddress = $"{DriverId}.{evt.ControllerID}";
                                        if (count >= 1)
                                        {
                                            break;
                                        }
                                        // Finds the lowest free sub-controller number by walking
                                        // the stored numbers in ascending order until one differs
                                        // from the counter. Stored 0000, 0001 and 0003 stop at
                                        // 0003 with i = 2; an empty table gives 0.
                                        int i = 0;
                                        cmd.CommandText = string.Format("SELECT sub_controller_address from sub_controllers where controller_address = '{0}.{1}' order by sub_controller_address asc", DriverId, evt.ControllerID);
                                        DbDataReader dr = cmd.ExecuteReader();
                                        while (dr.Read())
                                        {
                                            if (i != Convert.ToInt32(dr["sub_controller_address"]))
                                                break;
                                            i++;
                                        }
                                        dr.Close();
                                        // The address uses the bare number (5.7.2), while
                                        // sub_controller_address stores it padded to four digits
                                        // ('0002'). The reader above converts that text back to an
                                        // integer for its comparison.
                                        string subControllerAddress = $"{DriverId}.{evt.ControllerID}.{i}";
                                        string subController1Address = $"{DriverId}.{evt.ControllerID}.{i}.C1";
                                        queryString = "INSERT INTO sub_controllers(address, controller_address, sub_controller_address, sub_controller_type, description, poll, comms_setup)" +
                                            string.Format(" VALUES ('{0}', '{1}', '{2:D4}', '30301', @description, 1, @serialNumber);", subControllerAddress, controllerAddress, i);
                                        cmd.CommandText = queryString;
                                        cmd.ExecuteNonQuery();
                                    }
                                    break;
                                case EventSource.SubController:
                                    {
                                        // Looks up the sub-controller number whose comms_setup
                                        // equals subcontrollerUnid. When no row matches,
                                        // ExecuteScalar returns null and Convert.ToInt32 turns it
                                        // into 0.
                                        string readerDescription = evt.ExtraData["description"];
                                        string cameraModel = evt.ExtraData.ContainsKey("cameraModel") ? evt.ExtraData["cameraModel"] : string.Empty;
                                        string cameraSerialNumber = evt.DeviceUnid;
                                        string controllerAddress = $"{DriverId}.{evt.ControllerID}";
                                        string serverType = evt.ExtraData.ContainsKey("serverType") ? evt.ExtraData["serverType"] : string.Empty;
                                        string subcontrollerUnid = evt.ExtraData.ContainsKey("subcontrollerUnid") ? evt.ExtraData["subcontrollerUnid"] : string.Empty;
                                        // A ptzCapabilities value that is not a PtzCapabilities
                                        // name makes Enum.Parse throw before the connection opens;
                                        // the exception is logged and the event still counts as
                                        // handled.
                                        PtzCapabilities ptzCapabilities = evt.ExtraData.ContainsKey("ptzCapabilities") ?
                                        (PtzCapabilities)Enum.Parse(typeof(PtzCapabilities), evt.ExtraData["ptzCapabilities"]) : PtzCapabilities.None;
                                        conn.Open();

                                        cmd.Parameters.Clear();
                                        AddParameter(cmd, "@subcontrollerUnid", subcontrollerUnid);
                                        AddParameter(cmd, "@locationId", cameraSerialNumber);
                                        AddParameter(cmd, "@description", readerDescription);
                                        AddParameter(cmd, "@serverType", serverType);
                                        cmd.CommandText = "SELECT sub_controller_address FROM sub_controllers where comms_setup = @subcontrollerUnid;";
                                        int readerId = Convert.ToInt32(cmd.ExecuteScalar());
                                        string subControllerAddress = $"{DriverId}.{evt.ControllerID}.{readerId}";
                                        // An existing camera is matched by LocationId (the event's
                                        // DeviceUnid) under this sub-controller's address. A match
                                        // only has its description updated; otherwise a new device
                                        // row is inserted.
                                        cmd.CommandText = string.Format("SELECT address FROM devices WHERE address like '{0}.%' AND LocationId=@locationId;",
                                                    subControllerAddress);
                                        object deviceAddress = cmd.ExecuteScalar();// select camera by locationId
                                        // A NULL result and an absent row both give an empty
                                        // readerAddress1, which selects the insert path.
                                        string readerAddress1 = deviceAddress == null ? string.Empty : Convert.ToString(deviceAddress);
                                        if (string.IsNullOrEmpty(readerAddress1))
                                        {
                                            cmd.CommandText = $"SELECT address from devices where sub_controller_address = '{subControllerAddress}' order by address asc";
                                            DbDataReader dr = cmd.ExecuteReader();
                                            // New cameras take the smallest unused number from 1,
                                            // read from the digits after the first C in each
                                            // stored device address. Existing 5.7.2.C1 and
                                            // 5.7.2.C3 give C2, which is stored with
                                            // device_address 'C002'.
                                            int i = 1;
                                            var usedNumbers = new List<int>();
                                            while (dr.Read())
                                            {
                                                var devAddress = Convert.ToString(dr["address"]);
                                                var rnAddress = int.Parse(devAddress.Substring(devAddress.IndexOf("C") + 1));
                                                usedNumbers.Add(rnAddress);
                                            }
                                            dr.Close();
                                            while (usedNumbers.Contains(i))
                                                i++;
                                            readerAddress1 = $"{DriverId}.{evt.ControllerID}.{readerId}.C{i}";
                                            queryString = $"INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, Description, LocationId, osdp) VALUES('{readerAddress1}','{subControllerAddress}','C{i:D3}', 'Camera', 'Camera', @description, @locationId, @serverType); ";
                                            cmd.CommandText = queryString;
                                            cmd.ExecuteNonQuery();
                                            // PTZ capabilities are saved only when not None,
                                            // through InsertOrUpdateHardwareProperty under the
                                            // camera's address.
                                            if (ptzCapabilities != PtzCapabilities.None)
                                            {
                                                InsertOrUpdateHardwareProperty(readerAddress1, "ptzCapabilities", ptzCapabilities.ToString(), null);
                                            }
                                        }
                                        else
                                        {
                                            cmd.CommandText = "UPDATE DEVICES SET Description=@description WHERE address = '" + readerAddress1 + "';";
                                            cmd.ExecuteNonQuery();
                                            if (ptzCapabilities != PtzCapabilities.None)
                                            {
                                                InsertOrUpdateHardwareProperty(readerAddress1, "ptzCapabilities", ptzCapabilities.ToString(), null);
                                            }
                                        }
                                    }
                                    break;
                            }
                            break;

                        default:
                            retVal = base.ExeucteSpecialEventProcessing(evt); //if I don't know what do to with this event,pass it up the line.
                            break;
                    }
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
                if (!string.IsNullOrEmpty(queryString))
                {
                    Logger.Error(queryString);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Runs for each event. A null event is ignored, and ExeucteSpecialEventProcessing gets the
        /// first chance. Only when it returns false are the name, region and description looked up,
        /// the status updated, and the event logged, alarmed, displayed or mailed.
        /// ExecutePostEventProcessing runs in either case with retVal. Any exception, for example
        /// from an event code shorter than two characters, is logged and skips the post-processing.
        /// </summary>
        protected override void ProcessSingleEvent(UEventArgs msg)
        {
            if (msg == null) { return; }
            string controllerId = string.Empty;
            string controllerName = string.Empty;
            string readerId = string.Empty;
            string strDescription = string.Empty;
            string strOriginalDescription = string.Empty;
            string logString = string.Empty;
            double regionId = 0.0;
            string regionName = string.Empty;
            string alarmMessage = string.Empty;
            int logType = 0;
            string sendEmailTo = string.Empty;
            bool retVal = true;
            int evtResultInt = 0;

            try
            {
                ConsoleLogger.Trace($"ProcessSingleEvent - ControllerID [{msg.ControllerID}] - Event Code: [{msg.EventCode}] - EventId : [{msg.EventID}]");
                if (!ExeucteSpecialEventProcessing(msg))
                {
                    switch (msg.Source)
                    {
                        // Driver events take their name from the driver row. Data2, when set, is
                        // moved into the description and cleared on the event itself, so later
                        // handlers see it empty.
                        case EventSource.Driver:
                            controllerId = DriverId.ToString();
                            var rowDriverInfo = GetDriverInfo(controllerId);
                            if (rowDriverInfo != null)
                            {
                                controllerName = Convert.ToString(rowDriverInfo["Description"]);
                            }
                            if (!string.IsNullOrEmpty(msg.Data2))
                            {
                                strOriginalDescription = msg.Data2;
                                msg.Data2 = string.Empty;
                            }
                            break;

                        case EventSource.Controller:
                            {
                                controllerId = $"{DriverId}.{msg.ControllerID}";
                                DataSet dsTemp = GetControllerInfo(controllerId);
                                controllerName = dsTemp.Tables[0].Rows[0]["Description"].ToString();
                                // The region comes from a second result table only when
                                // GetControllerInfo returns exactly two tables and that table has
                                // a row; otherwise regionId stays 0 and regionName stays empty.
                                if (dsTemp.Tables.Count == 2 && dsTemp.Tables[1].Rows.Count > 0)
                                {
                                    regionId = Convert.ToDouble(dsTemp.Tables[1].Rows[0]["region_id"]);
                                    regionName = dsTemp.Tables[1].Rows[0]["Description"].ToString();
                                }
                                // The first two characters of the code decide where the
                                // description is read. For code TC012 with DeviceID 4 on
                                // controller 5.7, triggers.description is read where
                                // controller_address='5.7' AND trigger_id='4'. TS uses the region
                                // and time-schedule id, MC uses the macro table, and any other
                                // prefix leaves the description empty.
                                string eventCode = msg.EventCode.Substring(0, 2);
                                switch (eventCode)
                                {
                                    case "TS":
                                        string tsClause = string.Format("region_id={0} AND timeschedule_id={1}",
                                                                        regionId, msg.DeviceID);
                                        strOriginalDescription = Convert.ToString(GetSingleDatabaseValue("timeschedule_descriptions",
                                                                                                  "description", tsClause));
                                        break;
                                    case "TC":
                                        string tClause = string.Format("controller_address='{0}.{1}' AND trigger_id='{2}'",
                                                                        DriverId, msg.ControllerID, msg.DeviceID);
                                        strOriginalDescription = Convert.ToString(GetSingleDatabaseValue("triggers", "description", tClause));
                                        break;
                                    case "MC":
                                        string mClause = string.Format("controller_address='{0}.{1}' AND macro_id='{2}'",
                                                                        DriverId, msg.ControllerID, msg.DeviceID);
                                        strOriginalDescription = Convert.ToString(GetSingleDatabaseValue("macro_descriptions",
                                                                                               "description", mClause));
                                        break;
                                    default:
                                        break;
                                }
                            }
                            break;
                        case EventSource.SubController:
                            // Sub-controller events are keyed by the device address, for example
                            // 5.7.2.C3 for SubControllerID 2 and DeviceID 3.
                            controllerId = string.Format($"{DriverId}.{msg.ControllerID}.{msg.SubControllerID}.C{msg.DeviceID}");
                            GetDeviceInfo(controllerId);
                            break;
                        default:
                            // don't do anything
                            break;
                    }
                    string strEventDescription = GetEventDescription(msg.EventCode);
                    // The default of EVENT plus INFORMATIONAL is replaced according to Log_Type. 0
                    // turns everything off, 102 logs without display, 1–99 sets EVENT and ALARM,
                    // and 111–208 sets all three flags. 101, 103, 999 and every other value keep
                    // the default. For example, Log_Type 150 logs, alarms and displays the event.
                    UCommon.EventLogLevel eventLogLevel = EventLogLevel.EVENT | EventLogLevel.INFORMATIONAL;
                    DataRow dr = GetEventInformation(msg.EventCode, controllerId);
                    if (dr != null)
                    {
                        // A NULL Alarm_Message or Email becomes an empty string, and an empty
                        // Email means no mail is sent.
                        alarmMessage = (dr.IsNull("Alarm_Message")) ? string.Empty : (string)dr["Alarm_Message"];
                        sendEmailTo = (dr.IsNull("Email")) ? string.Empty : (string)dr["Email"];
                        // Without a row, logType stays 0 and logging is off.
                        logType = Convert.ToInt32(dr["Log_Type"]);
                    }
                    switch (logType)
                    {
                        case 0:
                            eventLogLevel = EventLogLevel.NONE;
                            break;
                        case 101:
                            eventLogLevel = EventLogLevel.EVENT | EventLogLevel.INFORMATIONAL;
                            break;
                        case 102:
                            eventLogLevel = EventLogLevel.EVENT;
                            break;
                        case 103:
                            eventLogLevel = EventLogLevel.EVENT | EventLogLevel.INFORMATIONAL;
                            break;
                        case 999:
                            break;
                        default:
                            if (logType == 0)
                            {
                                eventLogLevel = EventLogLevel.NONE;
                            }
                            else if (logType > 0 && logType < 100)
                            {
                                eventLogLevel = EventLogLevel.EVENT | EventLogLevel.ALARM;
                            }
                            else if (logType > 110 && logType < 209)
                            {
                                eventLogLevel = EventLogLevel.EVENT | EventLogLevel.INFORMATIONAL | EventLogLevel.ALARM;
                            }
                            break;
                    }
                    // Status is updated for every event that reaches this point, whatever its log
                    // level.
                    UpdateStatus(controllerId, msg.EventCode, msg.EventTime, msg.DeviceID);
                    if (eventLogLevel.HasFlag(EventLogLevel.EVENT))
                    {
                        // LogEvent and LogAlarm results are ANDed into retVal;
                        // DisplayInEventManager and SendNotification do not affect it.
                        retVal &= LogEvent(msg, controllerId, controllerName, "", strOriginalDescription, regionId, evtResultInt, logType);
                    }
                    if (eventLogLevel.HasFlag(EventLogLevel.ALARM))
                    {
                        retVal &= LogAlarm(msg, controllerId, controllerName, "", strOriginalDescription, regionId, logString, logType);
                    }
                    if (eventLogLevel.HasFlag(EventLogLevel.INFORMATIONAL))
                    {
                        DisplayInEventManager(msg, controllerId, controllerName, strOriginalDescription, regionId);
                    }
                    // Mail goes out only when Email holds something other than empty or "none" in
                    // any letter case.
                    if (!string.IsNullOrEmpty(sendEmailTo) && !sendEmailTo.Equals("none", StringComparison.CurrentCultureIgnoreCase))
                    {
                        SendNotification(msg, sendEmailTo, controllerId, regionId, controllerName, strEventDescription, alarmMessage, regionName);
                    }
                }
                ExecutePostEventProcessing(msg, retVal);
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }

        /// <summary>
        /// Hands the base class the event queue the manager keeps for this controller ID.
        /// </summary>
        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            return Manager.GetEventQueue(controllerId);
        }

    }
}
