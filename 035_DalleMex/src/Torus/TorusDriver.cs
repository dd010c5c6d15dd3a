/*
 * Mirrors the key cabinets listed by a cloud REST API into the access-control database, and turns
 * the API's event feed into controller events. At construction it reads its endpoint and
 * last-processed event time from hardware_properties, then loads this driver's cabinet controllers
 * into CabinetMap with their cloud ids. StartDriver first syncs the cabinet list, renaming and
 * re-zoning known cabinets or inserting new controllers with their sub-controller and devices. It
 * then arms a one-shot timer whose callback polls events and re-arms the timer when done, so each
 * poll finishes before the next is scheduled. CabinetMap and LastReceivedEvent are the state
 * shared by the sync and the poll.
 */
using Chilkat;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Enum;

namespace DalleMex.Torus
{
    /// <summary>
    /// The driver's work is the cabinet sync in CheckCabinets and the event poll in
    /// PollCloudForEvents, both built on the settings and cabinets loaded by the constructor.
    /// </summary>
    class TorusDriver : UBaseAccessControlService
    {
        /// <summary>
        /// Kept with the timer; StartDriver binds it to PollCloudForEvents.
        /// </summary>
        protected TimerCallback _eventWatcherCallback;

        /// <summary>
        /// Created in StartDriver with period -1, so it fires once; PollCloudForEvents calls Change
        /// in its finally block to schedule the next poll.
        /// </summary>
        protected Timer _eventWatcherTimer;

        /// <summary>
        /// The cloud API; a 'TorusApiEndpoint' hardware property of the driver points it elsewhere (e.g. a stand-in).
        /// </summary>
        private static string TORUS_API_ENDPOINT = "https://apim-au.torus-technology.com/generic/api/";

        /// <summary>
        /// Filters the controllers loaded at startup and is written as controller_type for every
        /// controller that AddControllerToDb inserts.
        /// </summary>
        private static int TORUS_HARDWARE_TYPE = 29000;

        /// <summary>
        /// Keyed by the integer controller address, which is the number after the driver id in the
        /// cabinet's Address. Filled at startup and by CheckCabinets. Lookups by Name (event poll)
        /// and by TorusId (sync) are linear scans over the values.
        /// </summary>
        private Dictionary<int, TorusCabinet> CabinetMap { get; } = new Dictionary<int, TorusCabinet>();

        /// <summary>
        /// Epoch seconds of the newest event taken so far. It is read from the LastTorusEvent
        /// property, stays 0 when that row is absent, and is written back after each successful
        /// poll.
        /// </summary>
        private long LastReceivedEvent { get; set; }

        /// <summary>
        /// Sent unchanged as the Authorization header of every request built by CreateChilHttp.
        /// </summary>
        private string TorusAuthKey { get; set; } = "YOUR_TORUS_API_KEY";

        /// <summary>
        /// Delay, counted from the end of one poll, before the next poll starts; it is multiplied
        /// by 1000 when the timer is re-armed.
        /// </summary>
        private int PollIntervalSeconds { get; set; } = 60;

        /// <summary>
        /// The settings and the stored cabinets are loaded here, so both are in place before
        /// StartDriver runs the sync and starts polling.
        /// </summary>
        public TorusDriver() : base(5678, "Torus Driver")
        {
            SetDriverProperties();

            PopulateInitialControllers();

            try
            {
                // The unlock result is only logged, and any exception is logged too, so
                // construction continues whether or not the unlock works.
                bool resp = new Http().UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE");
                if (resp)
                {
                    Logger.Error("Chilkat successfully unlocked");
                }
                else
                {
                    Logger.Error("Chilkat not successfully unlocked");
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1)
        {
        }

        protected override void ExecuteEventTriggers(string eventCode, string address, bool logged)
        {
        }

        protected override void ExecuteReaderCommand(uint controllerID, string doorID, int mode)
        {
        }

        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            return null;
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

        /// <summary>
        /// Loads this driver's cabinets of TORUS_HARDWARE_TYPE into CabinetMap, then attaches each
        /// one's TorusId from hardware_properties. Any failure is logged, and the map keeps
        /// whatever was added before it.
        /// </summary>
        protected override void PopulateInitialControllers()
        {
            try
            {
                using (DbConnection conn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = UBaseService.DBConnString;
                    cmd.Connection = conn;

                    conn.Open();
                    SetAppRole(cmd);

                    // The LIKE pattern matches addresses made of the driver id, a dot and anything
                    // after, which is the form AddControllerToDb writes.
                    cmd.CommandText = $"SELECT * FROM controllers where Address like '{UBaseService.DriverId}.%' AND Controller_Type = '{TORUS_HARDWARE_TYPE}'";

                    adapter.SelectCommand = cmd;
                    DataTable dt = new DataTable();
                    adapter.Fill(dt);
                    List<string> addresses = new List<string>();
                    foreach (DataRow dr in dt.Rows)
                    {
                        // AddControllerToDb stores this column as a four-digit string, so "0003"
                        // converts to 3, the same key used in Address "id.3".
                        int controllerId = Convert.ToInt32(dr["controller_address"]);
                        string name = Convert.ToString(dr["description"]);
                        string address = Convert.ToString(dr["address"]);
                        // A NULL offset is treated as 0 before it is converted to a time zone.
                        int gmtOffset = dr["gmt_offset"] == DBNull.Value ? 0 : Convert.ToInt32(dr["gmt_offset"]);

                        TorusCabinet cab = new TorusCabinet()
                        {
                            Address = address,
                            ControllerId = controllerId,
                            Name = name,
                            TimeZone = UConverter.GMTOffsetFieldToTimezone(gmtOffset),
                        };

                        addresses.Add(address);
                        // Dictionary.Add throws on a repeated controller_address. The catch below
                        // then ends loading, leaving earlier cabinets in the map without their
                        // TorusId.
                        CabinetMap.Add(controllerId, cab);
                    }
                    // With addresses "7.0" and "7.1", the join gives 7.0','7.1, so the query reads
                    // IN ('7.0','7.1').
                    string addressjoin = string.Join("','", addresses);
                    cmd.CommandText = $"SELECT * from hardware_properties where ADDRESS in ('{addressjoin}')";
                    dt = new DataTable();
                    adapter.Fill(dt);
                    foreach (DataRow dr in dt.Rows)
                    {
                        string address = Convert.ToString(dr["address"]);
                        string prop = Convert.ToString(dr["propName"]);
                        string val = Convert.ToString(dr["stringVal"]);

                        // Only the TorusId property is used; other properties of these addresses
                        // are ignored.
                        if (prop == "TorusId")
                        {
                            // The key comes from the second dot-separated part of the address, so
                            // "7.3" gives 3. An address without a dot throws here and ends loading
                            // through the catch.
                            int id = Convert.ToInt32(address.Split('.')[1]);
                            if (CabinetMap.ContainsKey(id))
                            {
                                CabinetMap[id].TorusId = val;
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
        /// CheckCabinets runs synchronously first, so cabinets that are new in the cloud are
        /// already in CabinetMap when the first poll maps events by cabinet name.
        /// </summary>
        public override void StartDriver()
        {
            Logger.Info("Staring TorusDriver... ");
            CheckCabinets();
            _eventWatcherCallback = new TimerCallback(PollCloudForEvents);
            // A period of -1 makes this a one-shot timer; the poll re-arms it.
            _eventWatcherTimer = new Timer(_eventWatcherCallback, null, UBaseService.TIMER_START_DELAY, -1);
        }

        public override void StopDriver()
        {
            Logger.Info("TorusDriver - Stop has been called");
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

        protected override void ProcessTimeScheduleCommand(uint controllerId, uint timeScheduleId, ScheduleCommand sCommand)
        {
        }

        protected override void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath)
        {
        }

        /// <summary>
        /// Reads the endpoint override and the stored event watermark for this driver id; any
        /// failure is logged and the defaults stay.
        /// </summary>
        protected override void SetDriverProperties()
        {
            try
            {
                using (DbConnection conn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = UBaseService.DBConnString;
                    cmd.Connection = conn;

                    conn.Open();
                    SetAppRole(cmd);

                    cmd.CommandText = $"SELECT stringval FROM hardware_properties where Address = '{UBaseService.DriverId}' AND propName = 'TorusApiEndpoint'";
                    // ExecuteScalar returns null when no row matches, so the built-in endpoint is
                    // kept in that case.
                    TORUS_API_ENDPOINT = Convert.ToString(cmd.ExecuteScalar() ?? TORUS_API_ENDPOINT);

                    cmd.CommandText = $"SELECT stringval FROM hardware_properties where Address = '{UBaseService.DriverId}' AND propName = 'LastTorusEvent'";
                    object obj = cmd.ExecuteScalar();
                    // When no LastTorusEvent row exists, one is inserted with value 0. This gives
                    // the UPDATE at the end of each poll a row to change, and since the watermark
                    // stays 0, the first poll takes every event.
                    if (obj != null)
                    {
                        LastReceivedEvent = Convert.ToInt64(obj);
                    }
                    else
                    {
                        cmd.CommandText = $"INSERT INTO hardware_properties (address, propname, stringval) VALUES ({UBaseService.DriverId}, 'LastTorusEvent', '0')";
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Fetches the TestEvents array, turns each event newer than the watermark into a
        /// UEventArgs for ProcessSingleEvent, stores the new watermark, and always re-arms the
        /// timer. The timer state argument is null.
        /// </summary>
        protected void PollCloudForEvents(object placeholder)
        {
            try
            {
                Logger.Info("Polling for event...");

                string endpoint = TORUS_API_ENDPOINT + "TestEvents";

                // A request or JSON parse failure goes to the catch. Then no event is processed
                // and no watermark is saved, but the finally still schedules the next poll.
                JArray testEvents = JArray.Parse(this.CreateChilHttp().QuickGetStr(endpoint));
                long pollStart = LastReceivedEvent;

                foreach (JToken tEvent in testEvents)
                {
                    string eventCode = tEvent["eventCode"].ToString().ToString();
                    DateTime hTime = DateTime.Parse(tEvent["eventTime"].ToString());
                    // Each event needs a context object. Without one, indexing it throws, and the
                    // catch ends the poll: earlier events in the batch are already processed and
                    // have raised LastReceivedEvent in memory, but the database value is not
                    // updated.
                    string cardNum =  tEvent["context"]["cardNumber"] != null ? tEvent["context"]["cardNumber"].ToString() : string.Empty;
                    string torusName = tEvent["context"]["cabinetName"] == null ? string.Empty :  tEvent["context"]["cabinetName"].ToString();

                    // Matches on the cabinet name, which CheckCabinets refreshed at start. When no
                    // cabinet has that name, the event is sent with ControllerID 0.
                    TorusCabinet torusCabinet = CabinetMap.Values.FirstOrDefault(x => x.Name == torusName);

                    // The cast to long drops fractions of a second, so events at 10:00:00.2 and
                    // 10:00:00.7 get the same time. With pollStart 1000, an event at 1000 is
                    // skipped and one at 1001 is taken.
                    double time = (long)UConverter.DateTimeToEpochTime(hTime);

                    // Only events newer than the last one received before this poll are taken, so the
                    // events of one second in a poll all come through; the highest event time seen is
                    // kept, so events that arrive out of order cannot move it backwards.
                    if (pollStart >= time)
                    {
                        continue;
                    }
                    LastReceivedEvent = Math.Max(LastReceivedEvent, (long)time);

                    // The cabinet's reader (R1 of its sub-controller 0) with the card number.
                    UEventArgs e = new UEventArgs { EventTime = hTime, DeviceID = 1, Data2 = cardNum };
                    e.ControllerID = (uint)(torusCabinet == null ? 0 : torusCabinet.ControllerId);
                    // Both return events map to one code, and both door-closed events map to one
                    // code. Cases that only break, and any event name not listed, leave EventCode
                    // unassigned, yet the event still goes to ProcessSingleEvent.
                    switch (eventCode)
                    {
                        case "ITEM_RETURNED_WITHIN_VALID_TIME":
                            e.EventCode = "RO061";
                            break;
                        case "ITEM_RETURNED_AFTER_VALID_TIME":
                            e.EventCode = "RO061";
                            break;
                        case "ITEM_RETRIEVED":
                            e.EventCode = "RO062";
                            break;
                        case "DOOR_UNLOCKED":
                            e.EventCode = "OO004";
                            break;
                        case "DOOR_LOCKED":
                            e.EventCode = "OO003";
                            break;
                        case "DOOR_TEMPER_DETECTED":
                            e.EventCode = "";
                            break;
                        case "DOOR_OPENED":
                            e.EventCode = "IO012";
                            break;
                        case "DOOR_OPEN_TOO_LONG":
                            e.EventCode = "IO008";
                            break;
                        case "DOOR_CLOSED_WITHIN_VALID_TIME":
                        case "DOOR_CLOSED_AFTER_OPENED_TOO_LONG":
                            e.EventCode = "IO011";
                            break;
                        case "EXTREME_LOW_BATTERY":
                            e.EventCode = "PO030";
                            break;
                        case "USER_FORGOT_USER_ID_AND_PIN":
                            break;
                        case "MULTICUSTODY_ITEM_RETRIEVED":
                            break;
                        case "MULTICUSTODY_FAILED_ATTEMPT":
                            break;
                        case "FIRMWARE_DOWNLOAD_COMPLETED":
                            break;
                        case "FIRMWARE_DOWNLOAD_CANCELLED":
                            break;
                        case "LTE_4G_NETWORK_DISCONNECTED":
                            break;
                        case "LTE_4G_CONNECTION_TURNED_ON":
                            break;
                        case "USER_LOGOUT":
                            break;
                        case "NO_ACTIVITY":
                            break;
                        case "CONFIGURATIONS_DOWNLOAD_COMPLETED":
                            break;
                        case "CABINET_DEPROVISION_FROM_SOFTWARE":
                            break;
                        case "CONFIGURATIONS_DOWNLOAD_CANCELLED":
                            break;
                        case "DEVICE_FIRMWARE_UPDATED":
                            break;
                        case "FIRMWARE_DOWNLOAD_START":
                            break;
                        case "BATTERY_CONNECTED":
                            break;
                        case "MULTICUSTODY_EXIT":
                            break;
                        case "PERMISSIONS_DOWNLOAD_START":
                            break;
                        case "RELAY_ON":
                            break;
                        case "WITNESS_USER_LOGIN_ATTEMPT_SUCCESSFUL":
                            break;

                    }
                    // Called for every event that passes the time check, whether or not a code was
                    // mapped.
                    ProcessSingleEvent(e);
                }

                // The watermark is stored once per poll, after all events, using parameters; a
                // failure inside the loop skips this step.
                using (DbConnection conn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = UBaseService.DBConnString;
                    cmd.Connection = conn;

                    conn.Open();
                    SetAppRole(cmd);
                    cmd.CommandText = "UPDATE hardware_properties SET stringval = @last WHERE Address = @address AND propName = 'LastTorusEvent'";
                    AddParameter(cmd, "@last", LastReceivedEvent.ToString());
                    AddParameter(cmd, "@address", UBaseService.DriverId.ToString());
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                // Runs even after an error. The next poll starts PollIntervalSeconds after this
                // one ends, 60 s by default, and -1 keeps it one-shot.
                _eventWatcherTimer.Change(PollIntervalSeconds * 1000, -1);
            }
        }

        /// <summary>
        /// Reads the Cabinets list and matches each entry to a stored cabinet by its lower-cased
        /// id. A match has its name and time zone updated in memory and in the controllers row; an
        /// unmatched entry is added as a new controller. Any failure outside the time-zone lookup
        /// is logged and ends the sync for the remaining cabinets.
        /// </summary>
        protected void CheckCabinets()
        {
            try
            {
                string endpoint = TORUS_API_ENDPOINT + "Cabinets";

                JArray testEvents = JArray.Parse(this.CreateChilHttp().QuickGetStr(endpoint));
                foreach (JToken cab in testEvents)
                {
                    // Lower-casing gives every id that AddControllerToDb stores the same form, so
                    // those ids match on later syncs.
                    string torusId = cab["id"].ToString().ToLower();
                    string name = cab["name"].ToString();
                    int itemCount = Convert.ToInt32(cab["itemCount"]);
                    string timezoneString = Convert.ToString(cab["timeZone"]); ;

                    TorusCabinet torusCabinet = CabinetMap.Values.FirstOrDefault(x => x.TorusId == torusId);
                    if (torusCabinet != null)
                    {
                        torusCabinet.Name = name;
                        // FindSystemTimeZoneById throws for an id unknown to Windows. That cabinet
                        // is then logged and skipped, and the remaining cabinets are still synced.
                        // The name has already been changed in memory by then, but not in the
                        // database.
                        try
                        {
                            torusCabinet.TimeZone = TimeZoneInfo.FindSystemTimeZoneById(timezoneString);
                        }
                        catch (Exception tzEx) when (tzEx is TimeZoneNotFoundException || tzEx is InvalidTimeZoneException)
                        {
                            Logger.Error(tzEx);
                            continue;
                        }
                        // The offset field is derived from the same zone id that was just accepted
                        // by FindSystemTimeZoneById.
                        int gmtOffsetField = UConverter.TimezoneToGMTOffsetField(timezoneString);
                        using (DbConnection conn = DbFactory.CreateConnection())
                        using (DbCommand cmd = DbFactory.CreateCommand())
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            conn.ConnectionString = UBaseService.DBConnString;
                            cmd.Connection = conn;

                            conn.Open();
                            SetAppRole(cmd);

                            // The row is found through the cabinet's Address, and the new name
                            // goes in as a parameter.
                            cmd.CommandText = $"UPDATE controllers set gmt_offset={gmtOffsetField}, description=@description WHERE ADDRESS = '{torusCabinet.Address}'";
                            AddParameter(cmd, "@description", name);
                            cmd.ExecuteNonQuery();
                        }
                    }
                    else
                    {
                        using (DbConnection conn = DbFactory.CreateConnection())
                        using (DbCommand cmd = DbFactory.CreateCommand())
                        using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                        {
                            conn.ConnectionString = UBaseService.DBConnString;
                            cmd.Connection = conn;

                            conn.Open();
                            SetAppRole(cmd);
                            // This query does not filter by hardware type, so addresses taken by
                            // any controller of this driver count as used.
                            cmd.CommandText = $"SELECT controller_address FROM controllers where Address like '{UBaseService.DriverId}.%' order by controller_address asc";
                            adapter.SelectCommand = cmd;
                            DataTable dt = new DataTable();
                            adapter.Fill(dt);
                            // Finds the lowest unused address by counting up through the sorted
                            // rows until one differs. Rows 0,1,2,4 give 3; rows 0,1,2 give 3; no
                            // rows give 0. This depends on the ascending ORDER BY.
                            int freeControllerAddress = 0;
                            foreach (DataRow dr in dt.Rows)
                            {
                                int address = Convert.ToInt32(dr["controller_address"]);
                                if (freeControllerAddress != address)
                                {
                                    break;
                                }
                                freeControllerAddress++;
                            }

                            TorusCabinet cabToAdd = new TorusCabinet()
                            {
                                Address = $"{UBaseService.DriverId}.{freeControllerAddress}",
                                ControllerId = freeControllerAddress,
                                ItemCount = itemCount,
                                Name = name,
                                TorusId = torusId,
                            };
                            // The cabinet enters CabinetMap only when every insert succeeds;
                            // otherwise it is unmatched on the next sync and handled as new again.
                            if (AddControllerToDb(cabToAdd))
                            {
                                CabinetMap.Add(cabToAdd.ControllerId, cabToAdd);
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
        /// Writes a controllers row, a TorusId property, sub-controller 0, a strike, contact and
        /// reader device, and one key device per item. The inserts are not in a transaction. It
        /// returns true only when all of them succeed; a failure is logged and returns false.
        /// </summary>
        protected bool AddControllerToDb(TorusCabinet cabToAdd)
        {
            bool retVal = false;
            try
            {
                Logger.Info($"Adding new controller - Address = {cabToAdd.Address}; TorusID = {cabToAdd.TorusId}; # Assets = {cabToAdd.ItemCount}'");
                using (DbConnection conn = DbFactory.CreateConnection())
                using (DbCommand cmd = DbFactory.CreateCommand())
                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                {
                    conn.ConnectionString = UBaseService.DBConnString;
                    cmd.Connection = conn;

                    conn.Open();
                    SetAppRole(cmd);

                    // D4 pads the controller address, so 3 is stored as "0003", which
                    // PopulateInitialControllers converts back to 3. The model text carries the
                    // item count.
                    cmd.CommandText = $"INSERT INTO Controllers (driver_id, address, controller_address, controller_type, description, model) VALUES ('{UBaseService.DriverId}', '{cabToAdd.Address}', '{cabToAdd.ControllerId.ToString("D4")}','{TORUS_HARDWARE_TYPE}',@name, 'TORUS {cabToAdd.ItemCount}')";
                    AddParameter(cmd, "@name", cabToAdd.Name);
                    cmd.ExecuteNonQuery();

                    cmd.Parameters.Clear();
                    cmd.CommandText = $"INSERT INTO hardware_properties (address, propName, stringval) VALUES('{cabToAdd.Address}', 'TorusId', @torusId)";
                    AddParameter(cmd, "@torusId", cabToAdd.TorusId);
                    cmd.ExecuteNonQuery();

                    cmd.Parameters.Clear();
                    // The sub-controller address is the cabinet address plus ".0", the same value
                    // as deviceRoot below.
                    cmd.CommandText = $"INSERT INTO sub_controllers(address, controller_address, sub_controller_address, sub_controller_type, description, poll) VALUES ('{cabToAdd.Address}.0', '{cabToAdd.Address}', '0000', '12345', @name, 1)";
                    AddParameter(cmd, "@name", cabToAdd.Name);
                    cmd.ExecuteNonQuery();

                    string deviceRoot = $"{UBaseService.DriverId}.{cabToAdd.ControllerId}.0";

                    // The strike, contact and reader get suffixes I1, O1 and R1 under deviceRoot;
                    // all three use device_address R001.
                    string address = $"{deviceRoot}.I1";
                    cmd.Parameters.Clear();
                    cmd.CommandText = $"INSERT INTO devices (address, sub_controller_address, device_address, device, device_type, description, enabled) VALUES('{address}','{deviceRoot}', 'R001', 'Door Strike', 'Door Strike', @description, 1)";
                    AddParameter(cmd, "@description", $"{cabToAdd.Name} Strike");
                    cmd.ExecuteNonQuery();
                    address = $"{deviceRoot}.O1";
                    cmd.Parameters.Clear();
                    cmd.CommandText = $"INSERT INTO devices (address, sub_controller_address, device_address, device, device_type, description, enabled) VALUES('{address}','{deviceRoot}', 'R001', 'Door Contact', 'Door Contact', @description, 1)";
                    AddParameter(cmd, "@description", $"{cabToAdd.Name} Contact");
                    cmd.ExecuteNonQuery();
                    address = $"{deviceRoot}.R1";
                    cmd.Parameters.Clear();
                    cmd.CommandText = $"INSERT INTO devices (address, sub_controller_address, device_address, device, device_type, description, enabled) VALUES('{address}','{deviceRoot}', 'R001', 'Proximity Reader', 'Reader', @description, 1)";
                    AddParameter(cmd, "@description", $"{cabToAdd.Name} Reader");
                    cmd.ExecuteNonQuery();
                    // Parameters are cleared once before the loop because the key inserts use no
                    // parameters.
                    cmd.Parameters.Clear();
                    // An ItemCount of 3 gives addresses A1 to A3 with device addresses A001 to
                    // A003; a count of 0 or less adds no keys.
                    for (int i = 1; i <= cabToAdd.ItemCount; i++)
                    {
                        address = $"{deviceRoot}.A{i}";
                        cmd.CommandText = $"INSERT INTO devices (address, sub_controller_address, device_address, device, device_type, description, enabled) VALUES('{address}','{deviceRoot}', 'A{i:D3}', 'Key', 'Key', 'Key {i}', 1)";
                        cmd.ExecuteNonQuery();
                    }
                }
                Logger.Info($"Controller successfully added. - Address = {cabToAdd.Address};");
                retVal = true;
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            return retVal;
        }

        /// <summary>
        /// A null value is sent as DBNull.Value, so the column is stored as NULL.
        /// </summary>
        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            DbParameter param = cmd.CreateParameter();
            param.ParameterName = name;
            param.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(param);
        }

        protected void GetSites()
        {
            try
            {
                string endpoint = TORUS_API_ENDPOINT + "GetEvents";

                Http http = this.CreateChilHttp();
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Each call builds a new Http object with its own Authorization header, so callers share
        /// no connection state.
        /// </summary>
        protected Http CreateChilHttp()
        {
            Http http = new Http();
            http.SetRequestHeader("Authorization", this.TorusAuthKey);
            return http;
        }

        protected override void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer)
        {
        }
    }
}
