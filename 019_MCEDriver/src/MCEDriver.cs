/*
 * Runs a Windows service that passes access decisions and floor maps to lift controllers. On start
 * it attaches HandleEvent to its own events and to the events of the shared MCEManager, starts
 * that manager, and loads controllers from the database. It then watches a command folder and arms
 * two one-shot timers for database and file commands. Command lines are split on spaces and become
 * credential commands queued on the manager. Polled-output events turn stored hex masks into floor
 * maps, and valid card reads are matched to a reader row, decoded against that controller's card
 * formats and written back as a text row in Controller_Commands.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Text.RegularExpressions;
using System.Threading;
using UCommon;
using UCommon.AccessControl;
using UCommon.Base;
using File = System.IO.File;
using NLog;

namespace MCEDriver
{
    public partial class MCEDriver : MCEServiceBase
    {
        /// <summary>
        /// Delay in milliseconds before the database and file command timers first fire; both are
        /// created with period -1, so this sets only their first run.
        /// </summary>
        static readonly int TIMER_START_DELAY = 5000;
        /// <summary>
        /// Width of each half of a command floor mask, which limits command floor numbers to 1
        /// through 200.
        /// </summary>
        static readonly int MAX_FLOORS = 200;
        private MCEManager Manager { get; set; } = null;
        /// <summary>
        /// Card reads (EC001) are handled here; every other event, the other codes in this list
        /// included, goes to the base class HandleEvent.
        /// </summary>
        static readonly String[] SPECIAL_EVENTS = {EventCode.EC001_CARD_READ_VALID_READER_CHIME,
                                                    EventCode.EC010_AUXILARY_INPUT,
                                                    EventCode.EC011_FIRE_ALARM,
                                                    EventCode.EC012_AUTO_MODE_ENABLE,
                                                    EventCode.EC013_MANUAL_MODE_ENABLE };
        // Required designer variable.
        private System.ComponentModel.IContainer components = null;

        public MCEDriver() : base(31000, "MCE Driver")
        {
            DriverNumber = 31000;
            DriverName = "MCE Driver";
            // Manager is the process-wide singleton, so every MCEDriver created in the process
            // shares its controllers, queues and events.
            Manager = MCEManager.Instance;
            InitializeComponent();
            SetDriverProperties();
            EnsureDataDirectory();
        }

        protected override void LoadAdditionalSettings()
        {
        }

        protected override void OnStart(string[] args)
        {
            // Both handlers are attached before the manager starts and the controllers connect, so
            // events raised during startup can reach HandleEvent.
            DriverEventAvailable += this.HandleEvent;
            Manager.ControllerEventAvailable += this.HandleEvent;

            // Start main driver thread
            Manager.Start();

            // Populate controllers
            PopulateInitialControllers();

            // The watcher path is set here, so StartCommandWatcher must not run before this
            // assignment. The file watcher takes the path as the system writes it (no backslash mapping).
            CommandFolderPath = (LocalDriverPath + "\\Commands\\").Replace('\\', Path.DirectorySeparatorChar);
            // Arms the folder watcher and the two command timers after the controllers above are
            // loaded, so commands are handled only once the controller table is filled.
            StartCommandWatcher();

            // Reports the service start with the driver number in the controller id field.
            var args2 = new UEventArgs();
            args2.EventCode = EventCode.HS001_SERVICE_STARTED;
            args2.Source = EventSource.Driver;
            args2.ControllerID = (uint)DriverNumber;
            args2.EventTime = DateTime.Now;
            OnDriverEventAvailable(args2);
        }

        protected override void OnStop()
        {
            // The folder watcher and the database timer are stopped first (Change(-1, -1) disables
            // the timer), so no new database or folder commands start while the manager stops and
            // disconnects its controllers.
            CommandWatcher.EnableRaisingEvents = false;
            DatabaseCommandWatcherTimer.Change(-1, -1);
            Manager.Stop();

            // The handlers are detached only after this stop event is raised, so HandleEvent is
            // still attached when it goes out.
            var args = new UEventArgs();
            args.EventCode = EventCode.HS002_SERVICE_STOPPED;
            args.ControllerID = (uint)DriverNumber;
            args.Source = EventSource.Driver;
            args.EventTime = DateTime.Now;
            OnDriverEventAvailable(args);
            Manager.ControllerEventAvailable -= this.HandleEvent;
            DriverEventAvailable -= this.HandleEvent;
        }

        /// <summary>
        /// Loads each controller row for this driver, joined to its channel row by driver id and
        /// physical address, and registers the polled ones with the manager in controller_address
        /// order.
        /// </summary>
        protected override void PopulateInitialControllers()
        {
            using (DbConnection dbConnection = CreateConnection())
            {
                // Create the command and set its properties.
                using (DbCommand readCommand = DbFactory.CreateCommand())
                {
                    try
                    {
                        dbConnection.Open();
                        readCommand.Connection = dbConnection;
                        readCommand.CommandText = string.Format("select* from controllers join channels on controllers.driver_id = channels.driver_id AND controllers.physical_address = channels.Channel where controllers.driver_id = {0} order by controller_address", DriverId);
                        DbDataReader dataRow = readCommand.ExecuteReader();

                        while (dataRow.Read())
                        {
                            // Column use here: Controller_Address is the controller id, EC_1_Name
                            // the IP address, port2 the port, poll the enable flag and Max_Cards
                            // the floor count.
                            var controllerId = Convert.ToUInt32(dataRow["Controller_Address"]);
                            var ipAddress = dataRow["EC_1_Name"].ToString();
                            var port = Convert.ToInt32(dataRow["port2"]);
                            var poll = Convert.ToBoolean(dataRow["poll"]);
                            var numFloors = Convert.ToInt32(dataRow["Max_Cards"]);

                            // Rows with poll false are skipped entirely. For a duplicate id
                            // AddController returns false and keeps the first controller, but
                            // SetFloorNumber still overwrites its floor count with this row's
                            // value.
                            if (poll) {
                                Manager.AddController(ipAddress, port, controllerId, null);
                                Manager.SetFloorNumber(controllerId, numFloors);
                            } 
                        }

                        dataRow.Close();
                    }
                    catch (Exception ex)
                    {
                        // A failing row, such as a NULL in a converted column, ends the whole
                        // load; controllers added before it stay registered.
                        Logger.Error(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Each entry is one space-separated command. A non-numeric first token goes to
        /// ExecuteDriverCommand; otherwise token 1 is the controller id and tokens 3 onward carry
        /// user, floor or car, reader side and reader, with a floor mask in token 10 for codes 2,
        /// 3, 5 and 6.
        /// </summary>
        protected override void ExecuteCommand(List<String> commandData)
        {
            // The try wraps the whole loop, so a parse failure in one entry logs the error and
            // skips every entry after it.
            try
            {

                foreach (var t in commandData)
                {
                    var tokens = t.Split(' ');

                    int commandCode;
                    uint controllerId = 0;

                    var result = Int32.TryParse(tokens[0], out commandCode);

                    if (!result)
                    {
                        ExecuteDriverCommand(tokens);
                    }
                    else
                    {
                        // Even code 4, which does nothing, needs a numeric token 1, or the
                        // exception ends the batch.
                        controllerId = UInt32.Parse(tokens[1]);

                        switch (commandCode)
                        {
                            // Code 1 is a granted turnstile read: token 7 is the destination floor
                            // and token 8 its side, where "0" means front as for token 5, and the
                            // flags are sent as 0.
                            case 1:
                            {
                                var userId = UInt32.Parse(tokens[3]);
                                var floorId = Byte.Parse(tokens[4]);
                                // Only the exact string "0" marks a front reader; any other value,
                                // "1" included, means rear.
                                var frontReader = tokens[5].Equals("0");
                                var readerId = Byte.Parse(tokens[6]);
                                var destinationFloor = Byte.Parse(tokens[7]);
                                var destFront = tokens[8].Equals("0");

                                Logger.Info(string.Format("CredentialPresented at Turnstile : Cmd From Database : {0}", t));
                                Manager.CredentialPresentedTurnstile(controllerId, true, userId, floorId, readerId, frontReader, destinationFloor, destFront, 0);
                                break;
                            }

                            // Code 2 is a granted read at a floor reader and code 5 below is the
                            // same read denied; both send the floors decoded from token 10.
                            case 2:
                            {
                                var userId = UInt32.Parse(tokens[3]);
                                var floorId = Byte.Parse(tokens[4]);
                                var frontReader = tokens[5].Equals("0");
                                var readerId = Byte.Parse(tokens[6]);
                                var floors = ParseFloorMask(tokens[10]);

                                Logger.Info(string.Format("CredentialPresented at Floor : Cmd From Database : {0}", t));
                                Manager.CredentialPresentedFloor(controllerId, true, userId, floorId, readerId, frontReader, floors);
                                break;
                            }

                            // Code 3 is a granted read inside a car and code 6 is the denied form.
                            // Token 4 is incremented before use, so car "0" in the command is sent
                            // as car 1, and the reader side is always sent as false.
                            case 3:
                            {
                                var userId = UInt32.Parse(tokens[3]);
                                var carId = Byte.Parse(tokens[4]);
                                var frontReader = tokens[5].Equals("0");
                                carId++;
                                var floors = ParseFloorMask(tokens[10]);

                                Logger.Info(string.Format("CredentialPresented at Car : Cmd From Database : {0}", t));
                                Manager.CredentialPresentedCar(controllerId, true, userId, carId, false, floors);
                                break;
                            }

                            // Code 4 is accepted and ignored; codes with no case pass through the
                            // switch the same way.
                            case 4:
                                break;

                            case 5:
                            {
                                var userId = UInt32.Parse(tokens[3]);
                                var floorId = Byte.Parse(tokens[4]);
                                var frontReader = tokens[5].Equals("0");
                                var readerId = Byte.Parse(tokens[6]);
                                var floors = ParseFloorMask(tokens[10]);

                                Manager.CredentialPresentedFloor(controllerId, false, userId, floorId, readerId, frontReader, floors);
                                break;
                            }

                            case 6:
                            {
                                var userId = UInt32.Parse(tokens[3]);
                                var carId = Byte.Parse(tokens[4]);
                                var frontReader = tokens[5].Equals("0");
                                carId++;
                                var floors = ParseFloorMask(tokens[10]);

                                Manager.CredentialPresentedCar(controllerId, false, userId, carId, false, floors);
                                break;
                            }
                        }

                        if (commandCode <= 1 && commandCode >= 6)
                            Logger.Debug(string.Format("Dispatched command to Controller {0} : {1}", controllerId, t));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Expects at least 400 characters: characters 0 to 199 are front doors and 200 to 399 rear
        /// doors, and only '1' counts as set. Extra characters are ignored, and a shorter mask
        /// throws. Example: '1' at index 0 and at index 202 gives floor 1 front and floor 3 rear.
        /// </summary>
        private static List<ElevatorFloor> ParseFloorMask(string floorMask)
        {
            var floors = new List<ElevatorFloor>();
            var frontMask = floorMask.Substring(0, MAX_FLOORS);
            var rearMask = floorMask.Substring(MAX_FLOORS);

            for (var i = 0; i < MAX_FLOORS; i++)
            {
                var floor = new ElevatorFloor();
                floor.FloorNumber = i + 1;
                floor.Front = frontMask[i] == '1';
                floor.Rear = rearMask[i] == '1';

                // Floors with neither side set are left out, so an all-'0' mask yields an empty
                // list.
                if (floor.Front || floor.Rear)
                    floors.Add(floor);
            }

            return floors;
        }

        /// <summary>
        /// Reacts only to last-write changes in CommandFolderPath.
        /// </summary>
        protected override void StartCommandWatcher()
        {
            CommandWatcher = new FileSystemWatcher();
            CommandWatcher.Path = String.Format(CommandFolderPath);
            CommandWatcher.NotifyFilter = NotifyFilters.LastWrite;

            // File change events go to CommandCreated; each timer below fires once, 5 s after this
            // call, because period -1 turns off repeating.
            CommandWatcher.Changed += CommandCreated;

            CommandWatcher.EnableRaisingEvents = true;

            DatabaseCommandWatcherCallback = ProcessCommandFromDatabase;
            DatabaseCommandWatcherTimer = new Timer(DatabaseCommandWatcherCallback, null, TIMER_START_DELAY, -1);

            FileCommandWatcherCallback = ProcessCommandFile;
            FileCommandWatcherTimer = new Timer(FileCommandWatcherCallback, null, TIMER_START_DELAY, -1);
        }

        /// <summary>
        /// Only polled-output events trigger work, loading the floor maps for that address; any
        /// other code is ignored.
        /// </summary>
        protected override void ExecuteEventTriggers(String eventCode, String address)
        {
            switch (eventCode)
            {
                case EventCode.PO001_CONTROLLER_POLLED_OUTPUTS:
                    GetControllerMaps(address);
                    break;
            }
        }

        /// <summary>
        /// Reads the veldadex_mask rows for one address and sends a SetMap to the controller whose id
        /// is the second dot-separated part of that address.
        /// </summary>
        private void GetControllerMaps(String address)
        {
            using (DbConnection dbConnection = CreateConnection())
            {
                // Create the command and set its properties.
                using (DbCommand readCommand = DbFactory.CreateCommand())
                {
                    try
                    {
                        dbConnection.Open();
                        readCommand.Connection = dbConnection;
                        // The ? placeholders bind by position, so parameters must be added in the
                        // order they appear in the SQL.
                        readCommand.CommandText = "select * from veldadex_mask where controller_address = ? order by controller_address";
                        readCommand.Parameters.AddWithValue("@ControllerAddress", address);
                        DbDataReader dataRow = readCommand.ExecuteReader();

                        while (dataRow.Read())
                        {
                            // The id comes from the address, not the row: for address "1.12.0"
                            // every row goes to controller 12, and an address with no second part
                            // throws, which ends the loop.
                            var address1 = address.Split('.');
                            var id = UInt32.Parse(address1[1]);
                            var state = Convert.ToInt32(dataRow["State"]);
                            var sf = Convert.ToString(dataRow["SF"]);
                            var sr = Convert.ToString(dataRow["SR"]);

                            var sfWords = UConverter.HexToBinaryString(sf).ToCharArray();
                            var srWords = UConverter.HexToBinaryString(sr).ToCharArray();

                            /** the bits are returned in the reverse order so let's flip them around since our lists start at 1 */
                            Array.Reverse(sfWords);
                            Array.Reverse(srWords);

                            var floors = new List<ElevatorFloor>();

                            // State 0 selects Source and any other state Destination; Lock is
                            // never chosen here.
                            var mode = (MCEMapType)(state == 0 ? 0 : 1);

                            // The loop length comes from SF, so SR must convert to at least as
                            // many bits or indexing throws. If SF converts to "00000101", the
                            // reversal sets indexes 0 and 2, giving floor 1 and floor 3.
                            for (var i=0; i < sfWords.Length; i++)
                            {
                                var floor = new ElevatorFloor();
                                floor.FloorNumber = i + 1;
                                floor.Front = sfWords[i] == '1';
                                floor.Rear = srWords[i] == '1';

                                if (floor.Front || floor.Rear)
                                    floors.Add(floor);
                            }

                            // Each row becomes one queued SetMap; the manager drops it if the
                            // controller id is unknown.
                            Manager.SetMap(id, mode, floors);
                        }

                        dataRow.Close();
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }
                }
            }
        }

        /// <summary>
        /// A fresh guid tags every log line for one event so those lines can be matched. Card reads
        /// are resolved to a reader row and a queued command row; all other events go to the base
        /// handler.
        /// </summary>
        protected override void HandleEvent(Object o, EventArgs messageArgs)
        {
            var guid = Guid.NewGuid();

            var tempEventArgs = messageArgs as UEventArgs;

            Logger.Info("Processing Event : ControllerID={0}; EventCode={1}; Data1={2}; DeviceId={3}; EventGuid={4}", tempEventArgs.ControllerID, tempEventArgs.EventCode, tempEventArgs.Data1, tempEventArgs.DeviceID, guid.ToString());

            try
            {
                if (SPECIAL_EVENTS.Contains(tempEventArgs.EventCode))
                {
                    switch (tempEventArgs.EventCode)
                    {
                        case EventCode.EC001_CARD_READ_VALID_READER_CHIME:
                            var mceAddress = String.Empty;
                            var ControlPoint = 0;
                            var controlUnit = 0;
                            var controlAddr = 0;
                            var hexSerialReaderAddress = String.Empty;

                            // The reader and floor ids from the event select the smask row;
                            // GroupId appears only in the log lines.
                            var unityReaderID = tempEventArgs.ExtraData["ReaderId"];
                            var groupId = tempEventArgs.ExtraData["GroupId"];
                            var side = tempEventArgs.ExtraData["Side"];
                            var unityFloorId = tempEventArgs.ExtraData["FloorId"];

                            using (DbConnection dbConnection = CreateConnection())
                            {
                                // Create the command and set its properties.
                                using (DbCommand readCommand = DbFactory.CreateCommand())
                                {
                                    dbConnection.Open();
                                    readCommand.Connection = dbConnection;
                                    // Only type 2 rows are matched, and SingleRow reads at most
                                    // the first match.
                                    readCommand.CommandText = "select * from veldadex_smask where SF = ? AND DOP_Floor_ID=? AND type=2";
                                    readCommand.Parameters.AddWithValue("@SF", unityReaderID);
                                    readCommand.Parameters.AddWithValue("@FloorId", unityFloorId);

                                    DbDataReader dataRow = readCommand.ExecuteReader(CommandBehavior.SingleRow);
                                    if (dataRow.Read())
                                    {
                                        mceAddress = dataRow["Address"].ToString();
                                        var address = mceAddress.Split('.');

                                        // Part 1 is the control unit, and parts 0 and 1 form the
                                        // controller address. The control point is twice part 2
                                        // plus the digits of part 3 minus one. Example:
                                        // "10.3.4.R2" gives unit 3, controller "10.3" and point
                                        // 2*4 + (2-1) = 9.
                                        controlUnit = int.Parse(address[1]);
                                        controlAddr = int.Parse(address[2]);

                                        hexSerialReaderAddress = address[0] + "." + address[1];
                                        ControlPoint = (2 * int.Parse(address[2])) + (int.Parse(Regex.Replace(address[3], "[^.0-9]", "")) - 1);

                                        Logger.Info("Found match for MCEReader:{0}; Floor:{1}; GroupId:{2}; DraroNexReaderID={3}; EventGuid={4}", unityReaderID, unityFloorId, groupId, mceAddress, guid.ToString());
                                    }
                                    else
                                    {
                                        Logger.Info("Could not find match for MCEReader:{0}; Floor:{1}; GroupId:{2}; EventGuid={3}", unityReaderID, unityFloorId, groupId, guid.ToString());
                                    }

                                    dataRow.Close();

                                    // hexSerialReaderAddress stays empty when no veldadex_smask row
                                    // matches, so nothing is queued for an unknown reader.
                                    if (!string.IsNullOrEmpty(hexSerialReaderAddress))
                                    {
                                        // Verify that there's a controller for this in our MCE driver controller table
                                        readCommand.CommandText = "SELECT * from controllers where address = ?";
                                        // Parameters are cleared before each reuse of the command;
                                        // otherwise the earlier values would stay bound to the new
                                        // statement.
                                        readCommand.Parameters.Clear();
                                        readCommand.Parameters.AddWithValue("@Address", hexSerialReaderAddress);
                                        dataRow = readCommand.ExecuteReader(CommandBehavior.SingleRow);
                                        var cardFormats = new List<CardFormat>();

                                        // Card_Format1 to Card_Format8 are read. A column for
                                        // which CardFormat.Parse returns null is skipped, and each
                                        // kept format takes its column number as ID.
                                        if (dataRow.Read())
                                        {
                                            for (int i = 1; i < 9; i++)
                                            {
                                                var formatString = string.Format("Card_Format{0}", i);
                                                var format = dataRow[formatString].ToString();
                                                var cardFormat = CardFormat.Parse(format);

                                                if (cardFormat != null)
                                                {
                                                    cardFormat.ID = i;
                                                    cardFormats.Add(cardFormat);
                                                }
                                            }
                                        }

                                        dataRow.Close();

                                        /** Find card formats that match the length of the data1 field */

                                        var filteredCardFormats = cardFormats.FindAll(x => x.NumBits == tempEventArgs.Data1.Length);
                                        // Data1 is a string of '0' and '1' characters. Only
                                        // formats whose total bit count equals its length are
                                        // tried, in ascending order of card number width.
                                        filteredCardFormats.Sort(Comparer<CardFormat>.Create((x, y) => x.CardNumberBits < y.CardNumberBits ? -1 : x.CardNumberBits == y.CardNumberBits ? 0 : 1));

                                        var card = String.Empty;
                                        var facilityCode = 0;

                                        var issueCode = String.Empty;
                                        var cardFormat2 = 0;

                                        /** Parse curresponding card formats to get the facility, card, issue and format parameters */
                                        foreach (var filteredCardFormat in filteredCardFormats)
                                        {
                                            // Each candidate overwrites facility, card, issue and
                                            // format, and a width of 0 decodes as 0. Bits are read
                                            // in base 2 from the offset: "101101" at offset 0 with
                                            // width 3 gives 5. The loop stops at the first format
                                            // whose configured facility code equals the decoded
                                            // one; otherwise the last format tried is kept. With
                                            // no candidate, the command carries format 0, facility
                                            // 0 and empty card and issue fields.
                                            facilityCode = filteredCardFormat.FacilityCodeBits == 0
                                                                ? 0
                                                                : Convert.ToInt32(
                                                                tempEventArgs.Data1.Substring(
                                                                    filteredCardFormat.FacilityCodeOffset,
                                                                    filteredCardFormat.FacilityCodeBits), 2);

                                            card =
                                                Convert.ToUInt64(
                                                    tempEventArgs.Data1.Substring(filteredCardFormat.CardNumberOffset, filteredCardFormat.CardNumberBits), 2).
                                                        ToString();

                                            issueCode = filteredCardFormat.IssueCodebits == 0
                                                            ? "0"
                                                            : Convert.ToInt32(
                                                                 tempEventArgs.Data1.Substring(filteredCardFormat.IssueCodeOffset,
                                                                     filteredCardFormat.IssueCodebits), 2).ToString();

                                            // IDs start at 1, so Card_Format3 is sent as format 2.
                                            cardFormat2 = filteredCardFormat.ID - 1;

                                            if (filteredCardFormat.FacilityCode == facilityCode)
                                                break;
                                        }

                                        //331 <controller_id> 1 <control_point> -1 <format> <fac> <card> 0
                                        var formattedCommand = string.Format("331 {0} 1 {1} -1 {2} {3} {4} {5}",
                                                                             controlUnit, ControlPoint, cardFormat2, facilityCode,
                                                                              card, issueCode);

                                        // The INSERT names the address and command columns; the
                                        // row id is left to the table.
                                        readCommand.CommandText = "INSERT INTO Controller_Commands (Address, cmd) Values (?, ?)";
                                        // Example: unit 3, point 9, format 2, facility 45, card
                                        // 1234 and issue 0 give "331 3 1 9 -1 2 45 1234 0", stored
                                        // under address "10.3".
                                        readCommand.Parameters.Clear();
                                        readCommand.Parameters.AddWithValue("@Address", hexSerialReaderAddress);
                                        readCommand.Parameters.AddWithValue("@Command", formattedCommand);
                                        readCommand.ExecuteNonQuery();

                                        Logger.Info("Queuing Dorvevia Reader Cmd {0} - {1} - {2}", mceAddress, formattedCommand, guid.ToString());
                                    }
                                }
                            }
                            break;

                        default:
                            base.HandleEvent(o, messageArgs);
                            break;
                    }
                }
                else
                    base.HandleEvent(o, messageArgs);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Reader, reset, control point and time commands from the base class need no action here
        /// and return at once.
        /// </summary>
        protected override void ExecuteReaderCommand(uint controllerID, uint subControllerID, string deviceID, int mode)
        {

        }

        protected override void ProcessResetController(uint controllerId)
        {

        }

        /// <summary>
        /// The switch has only a default arm, and the catch also sets false, so this returns false
        /// for every event code.
        /// </summary>
        protected override bool ExeucteSpecialEventProcessing(UEventArgs args)
        {
            bool result = true;

            try
            {
                switch (args.EventCode)
                {
                    default:
                        result = false;
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID)
        {
        }

        protected override void ProcessSetControllerTime(uint controllerID, string timezone, bool hasDST)
        {
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            // 
            // MCEDriver
            // 
            this.ServiceName = "Service1";
        }
        #endregion
    }
}
