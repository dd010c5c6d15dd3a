/*
 * Parses database rows into time schedules, access levels and personnel records for the DSR lock
 * panel and passes them to the shared AssaDSRManager singleton. It also carries out GUI commands
 * and rewrites or drops panel events by reading and writing the SQL tables. The constructor reads
 * the facility code, default card type and Precision_Access flag, then fills the card format id to
 * name map that ProcessSingleUser consults for every credential. PopulateInitialControllers loads
 * this driver's type 28000 controllers and the locks on their readers, with each lock's last event
 * time, and hands each polled controller to the manager. ExecuteSpecialCommandProcessing and
 * ExeucteSpecialEventProcessing branch on a command word or number, or on an event code, and each
 * case opens its own database connection.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.Common;
using System.Numerics;
using NLog;
using System.Diagnostics;
using System.Runtime.Remoting.Messaging;
using System.Linq;
using UCommon.AccessControl;
using UCommon.Base;
using UCommon.Interfaces;
using UCommon.Miscellaneous;
using UCommon.Enum;
using UCommon;
using System.Data;
using System.Text;
using System.Xml.Linq;
using System.IO;

namespace DalleMex.AssaDSR
{
    /// <summary>
    /// Access control service for controller type 28000. Panel traffic goes through Manager, which
    /// is the one AssaDSRManager instance. This class parses rows, maps GUI command numbers to
    /// panel calls, and keeps the devices, states and hardware_properties tables in line with what
    /// the locks report.
    /// </summary>
    class AssaDSRDriver : UBaseAccessControlService, IAccessControlService
    {
        /// <summary>
        /// INI file helper for the DSR Driver
        /// </summary>
        internal static IniFile DsrIni = new IniFile($@"{UConstants.LocalPath}\Drivers\dsr2000.ini");


        /// <summary>
        /// A map of Card Format ID to the Card Format name associated with it
        /// </summary>
        protected ConcurrentDictionary<int, string> CardTypeMap { get; } = new ConcurrentDictionary<int, string>();

        /// <summary>
        /// Static, so every driver instance shares it. LoadCardFormats appends one entry per
        /// CardFormat element on each call and does not replace what is already there.
        /// </summary>
        internal static List<CardFormat> AssaCardFormats { get; private set; } = new List<CardFormat>();
        /// <summary>
        /// Static and false by default. In this class only LoadIniSettings assigns it, and it
        /// assigns it on every call.
        /// </summary>
        internal static bool AlwaysDecodeCard { get; private set; } = false;

        /// <summary>
        /// Whether the Precision Access database specification is in use, in which case credential dates are stored as epoch times
        /// </summary>
        private int PrecisionAccess { get; set; }

        /// <summary>
        /// The name of the driver's INI file
        /// </summary>
        private string DriverIniPath => $@"{UCommon.UConstants.RemotePath}\Drivers\{DriverNumber}.ini";

        /// <summary>
        /// The facility code associated with newly created credentials if none is associated with the personnel record
        /// </summary>
        private uint RegistryFacilityCode { get; set; }

        /// <summary>
        /// The default card format to use when there is no card format associated
        /// </summary>
        private string RegistryCardType { get; set; } = String.Empty;

        // An array of GUI actions where DSR needs some processing that does not fit the UNiversal Driver method
        private static readonly string[] SPECIAL_SHELL_EVENT = { "RI005", "RI011", "RI002", "RI012", "OO007", "OO008", "OO014", "OO015" };

        /// <summary>
        /// Holds all functions pertaining to interaction with the Assa DSR panel.  Largely responsible
        /// for panel communication.
        /// </summary>
        private AssaDSRManager Manager = AssaDSRManager.Instance;

        /// <summary>
        /// Default constructor for the driver.
        /// 
        /// ControllerType for Assa DSR's is 28000.  The driver name is Assa DSR Driver.
        /// </summary>
        public AssaDSRDriver()
            : base(28000, "Assa DSR Driver")
        {
            // We really don't have a way to fire this from the GUI so we'll just do it from the driver.
            var path = UConstants.RemotePath + @"\Drivers\12000.ini";
            // When the OS FacilityCode setting is missing or is not an unsigned integer, this
            // stays zero. ProcessSingleUser then has no fallback facility code for records that
            // carry none.
            UInt32 facilityCode = 0;
            RegistryFacilityCode = UInt32.TryParse(_functions.ReadSys1("OS", "FacilityCode"), out facilityCode) ? facilityCode : 0;
            // Kept as the raw setting text. RegistryCredTypeConverter turns it into a panel format
            // name, and only for a card type id that CardTypeMap does not hold.
            RegistryCardType = _functions.ReadSys1("OS", "CardType");
            // The flag comes from the 12000.ini file built above, and read_info needs that path by
            // ref. A missing or non-integer value gives 0, which makes ProcessSingleUser read
            // credential dates as day counts. Any other number switches it to epoch conversion.
            PrecisionAccess = Int32.TryParse(_functions.read_info(ref path, "Access Database Specification", "Precision_Access", false), out Int32 tempAccess) ? tempAccess : 0;

            // Fills CardTypeMap before any credential is parsed. A database failure is logged
            // inside RefreshCardTypeList and leaves the map empty, so every credential then falls
            // back to the registry card type.
            RefreshCardTypeList();
            SetDriverProperties();

        }

        #region UBaseAccessControlService Override Functions

        /// <summary>
        /// Processes one single Timeschedule from a string array.
        /// 
        /// Called when the Driver gets a ValueChange event from the SQL Database. It allows the Driver to update the ONE Timeschedule in the panel
        /// </summary>
        /// <param name="data">The SQL return data adapter as a one dimensional string array.</param>
        /// <returns>A fully populated Timeschedule object.</returns>
        protected override TimeSchedule ProcessSingleTimeschedule(string[] data)
        {
            // Returns null instead of a partial schedule when any field fails to parse, so callers
            // must check for null before sending it to the panel.
            TimeSchedule tSchedule = new TimeSchedule();
            try
            {
                // temporarily hard coded right now
                int maxNumberOfIntervals = 12;
                // Column 3 holds the schedule id. Columns 0 to 2 are not read here.
                tSchedule.ScheduleID = int.Parse(data[3]);
                int i = 0;
                // Each interval takes 11 columns from index 4 on. The order is id, start, stop,
                // holiday flag, then Saturday down to Monday, then Sunday. For interval i = 1 the
                // id is at 15, start at 16, stop at 17 and Sunday at 25.
                for (i = 0; i < maxNumberOfIntervals; ++i)
                {
                    // Interval i needs column 14 + 11i, so the row must hold at least 15 + 11i
                    // values. A 26-column row passes for i = 0 (needs 15) and i = 1 (needs 26),
                    // then stops at i = 2 (needs 37), giving at most two intervals.
                    if (data.Length < 15 + (11 * i))
                        break;
                    // Every value here goes through int.Parse, so an empty or non-numeric cell
                    // throws. The whole schedule then becomes null in the catch below, including
                    // intervals already parsed.
                    int intervalId = int.Parse(data[4 + (11 * i)]);
                    int tStart = int.Parse(data[5 + (11 * i)]);
                    int tStop = int.Parse(data[6 + (11 * i)]);
                    TimeInterval nInterval = new TimeInterval();
                    nInterval.StartTime = tStart;
                    nInterval.StopTime = tStop;
                    nInterval.IntervalID = intervalId;
                    // Weekday columns run backwards from Saturday at offset 8 to Monday at offset
                    // 13, and Sunday sits after them at offset 14. Only the exact value 1 counts
                    // as set, so 2 or -1 mean the day is off.
                    nInterval.Monday = int.Parse(data[13 + (11 * i)]) == 1 ? true : false;
                    nInterval.Tuesday = int.Parse(data[12 + (11 * i)]) == 1 ? true : false;
                    nInterval.Wedensday = int.Parse(data[11 + (11 * i)]) == 1 ? true : false;
                    nInterval.Thursday = int.Parse(data[10 + (11 * i)]) == 1 ? true : false;
                    nInterval.Friday = int.Parse(data[9 + (11 * i)]) == 1 ? true : false;
                    nInterval.Saturday = int.Parse(data[8 + (11 * i)]) == 1 ? true : false;
                    nInterval.Sunday = int.Parse(data[14 + (11 * i)]) == 1 ? true : false;
                    // The holiday flag sits at offset 7, just before the weekday block, and
                    // follows the same rule of only 1 meaning set.
                    nInterval.Holiday1 = int.Parse(data[7 + (11 * i)]) == 1 ? true : false;

                    // Intervals that fail IsValidAssaInterval are left out without a log entry.
                    // The schedule can then hold fewer intervals than the row, and the kept
                    // intervals keep their own ids from the row.
                    if (nInterval.IsValidAssaInterval())
                        tSchedule.Intervals.Add(nInterval);
                }
            }
            catch(Exception ex)
            {
                Logger.Error(ex);

                // The whole incoming row is logged with spaces between values, so the bad field
                // can be found in the log next to the exception above.
                Logger.Error("Failed to parse time schedule from Command : {0}", String.Join(" ", data));
                tSchedule = null;
            }
            return tSchedule;
        }

        /// <summary>
        /// Processes one single Access Level from a string array.
        /// 
        /// Called when the Driver gets a ValueChange event from the SQL Database. It allows the Driver to update the ONE Access Level in the panel.
        /// </summary>
        /// <param name="data">The SQL return data adapter as a one dimensional string array.</param>
        /// <returns>A fully populated AccessLevel object.</returns>
        protected override AccessLevel ProcessSingleACL(string[] data)
        {
            // Returns null when any field fails to parse, so a single bad cell drops the whole
            // access level rather than sending a partial one.
            AccessLevel nAccessLevel = new AccessLevel();
            try
            {
                // Convert.ToUInt16 throws for a negative id or one above 65535, and that lands in
                // the catch and gives null.
                nAccessLevel.AccessLevelID = Convert.ToUInt16(data[3]);
                // Doors are numbered 1 to 511, and door i reads its time value from column 5 + i.
                // Door 1 uses column 6 and door 511 uses column 516, so the row must have at least
                // 517 values or the level becomes null.
                for (int i = 1; i < 512; ++i)
                {
                    // Any positive value in column 4 marks the level as double tap. Zero or a
                    // negative value leaves the default.
                    if ((int.Parse(data[4]) > 0))
                        nAccessLevel.IsDoubleTap = true;
                    UInt16 dayInterval = UInt16.Parse(data[5 + i]);
                    // A zero time value means the door is not in this level. Only nonzero entries
                    // are added, as a pair of the time value and the door number as text; for
                    // example, a 2 in column 8 adds (2, "3") for door 3.
                    if (dayInterval != 0)
                    {
                        int door = i;
                        nAccessLevel.TimeAndDoors.Add(new KeyValuePair<UInt16, string>(dayInterval, door.ToString()));
                    }
                }
            }
            catch(Exception ex)
            {
                // The exception alone is logged, without the row, unlike the time schedule parser.
                Logger.Error(ex);

                nAccessLevel = null;
            }

            return nAccessLevel;
        }

        /// <summary>
        /// Processes one single Credential from a string array.
        /// 
        /// Called when the Driver gets a ValueChange event from the SQL Database. It allows the Driver to update the ONE User in the panel.
        /// </summary>
        /// <param name="data">The SQL return data adapter as a one dimensional string array.</param>
        /// <returns>A fully populated Personnel object.</returns>
        protected override Personnel ProcessSingleUser(string[] data)
        {
            // The same Personnel object is always returned. A row whose card number does not parse
            // comes back with only ID and UserEnabled set, and a parse error later on returns
            // whatever fields were filled before it.
            Personnel pUser = new Personnel();
            try
            {
                // The record id comes from column 123. Every parsed user is marked enabled,
                // whatever the credential options say.
                pUser.ID = Int32.Parse(data[123]);
                pUser.UserEnabled = true;

                AccessCredential cred = new AccessCredential();

                // Column 4 must parse as an integer card number. Empty or non-numeric text skips
                // the whole credential, and only a warning is logged below.
                BigInteger cardSerialNumber = -1;
                if (BigInteger.TryParse(data[4], out cardSerialNumber))
                {
                    // Column 3 is a bit field decoded below: 0x01 active, 0x02 free anti-passback,
                    // 0x04 VIP, 0x08 ADA and 0x10 PIN exempt. For example, 0x15 gives active, VIP
                    // and PIN exempt, with the other two flags off.
                    int options = Int32.Parse(data[3]);

                    UInt32 recordFacilityCode = UInt32.Parse(data[120]);
                    int cardType = Int32.Parse(data[119]);

                    // The token is the card number written as at least 12 uppercase hex digits, so
                    // a card number of 255 becomes 0000000000FF.
                    pUser.Token = cardSerialNumber.ToString("X12");
                    // Column 1 gives the credential id. Only one credential is built per row.
                    cred.ID = Convert.ToInt32(data[1]); // We're defaulting to the first credential for each user
                    cred.CardActive = (options & 0x01) == 0x01 ? true : false;
                    cred.VIP = (options & 0x04) > 0 ? true : false;
                    cred.PINExempt = (options & 0x10) > 0 ? true : false;
                    cred.ADA = (options & 0x08) > 0 ? true : false;
                    cred.FreeAPB = (options & 0x02) == 0x02 ? true : false;
                    // The card type id from column 119 is looked up in CardTypeMap. An id that is
                    // not in the map falls back to the registry default name converted by
                    // RegistryCredTypeConverter, which yields UNKNOWN for a name it does not
                    // recognise.
                    cred.CardType = CardTypeMap.ContainsKey(cardType) ? CardTypeMap[cardType] : RegistryCredTypeConverter(RegistryCardType);
                    cred.CardNumber = cardSerialNumber;
                    cred.IssueCode = UInt32.Parse(data[5]);
                    // The text "0" means no PIN and is stored as empty. Any other text, including
                    // leading zeros such as "0123", is kept as given.
                    cred.PIN = data[6].Equals("0") ? string.Empty : data[6];
                    cred.TriggerCode = Int32.Parse(data[47]);
                    pUser.AddCredential(cred);

                    cred.APBLocation = Int32.Parse(data[39]);
                    cred.UseCount = Int32.Parse(data[40]);
                    // Zero in column 120 means the record has no facility code of its own, so the
                    // registry value read in the constructor is used instead.
                    cred.FacilityCode = recordFacilityCode == 0 ? RegistryFacilityCode : recordFacilityCode;
                    // With PrecisionAccess at 0, columns 41 and 42 count whole days from the 1900
                    // base date: 0 gives the base date itself and 7 gives one week later.
                    if (PrecisionAccess == 0)
                    {
                        cred.ActivationDate = (new DateTime(1900, 1, 1)).AddDays(Convert.ToInt32(data[41]));
                        cred.ExpirationDate = (new DateTime(1900, 1, 1)).AddDays(Convert.ToInt32(data[42]));
                    }
                    else
                    {
                        // With a nonzero PrecisionAccess, the same two columns are read as doubles
                        // and converted from epoch time by UConverter.EpocTimeToPanelTime.
                        cred.ActivationDate = UConverter.EpocTimeToPanelTime(Convert.ToDouble(data[41]), true);
                        cred.ExpirationDate = UConverter.EpocTimeToPanelTime(Convert.ToDouble(data[42]), true);
                    }

                    // Columns 7 to 38 hold up to 32 access level ids. Zero marks an empty slot and
                    // is skipped, so a user with levels only in columns 7 and 9 gets two levels.
                    for (int i = 0; i < 32; ++i)
                    {
                        UInt16 acID = UInt16.Parse(data[7 + i]);
                        if (acID > 0)
                            pUser.AddAccessLevel(acID);
                    }
                }
                else
                {
                    // Column 1 is logged to identify the row whose card number could not be
                    // parsed.
                    Logger.Warn("Personnel record had no credential in personnel download : {0}", data[1]);
                }

            }
            catch (Exception ex)
            {
                // Errors are only logged, and the partly filled Personnel object is still returned
                // below.
                Logger.Error(ex);
            }
            return pUser;
        }

        /// <summary>
        /// Delete One of more Personnel Records on the Panel
        /// </summary>
        /// <param name="controllerId">The UDL Controller Id</param>
        /// <param name="users">The list of personnel records to delete</param>
        public void ProcessDeleteCredential(UInt32 controllerId, List<Personnel> users)
        {
            // The whole list goes to the manager in one call for the given controller.
            Manager.RemoveCredential(controllerId, users);
        }

        public void ProcessDownloadACL(UInt32 controllerId, List<AccessLevel> acls, bool isFullDownload)
        {
            Manager.DownloadAccessLevels(controllerId, acls, true);
        }

        public void ProcessDownloadCardFormat(UInt32 controllerId, List<CardFormat> formats)
        {
        }

        public void ProcessDownloadHardware(UInt32 controllerId, List<Input> inputs, List<Output> outputs, List<Reader> readers, List<AccessPoint> doors, List<SubController> subcontrollers, bool isFullDownload)
        {
        }

        public void ProcessDownloadHoliday(UInt32 controllerId, List<Holiday> holidays)
        {
        }

        /// <summary>
        /// Download Change Personnel 
        /// </summary>
        /// <param name="controllerId"> The UDL Controller Id</param>
        /// <param name="users">The list of Personnel to download</param>
        public void ProcessDownloadPersonnel(UInt32 controllerId, List<Personnel> users, bool isFullDownload)
        {
            // Unlike the schedule and access level download methods, errors from the manager are
            // caught and logged here instead of reaching the caller.
            try
            {
                Manager.AddOrModifyUser(controllerId, users, isFullDownload);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public void ProcessDownloadSchedule(UInt32 controllerId, List<TimeSchedule> timeSchedules, bool isFullDownload)
        {
            Manager.AddOrModifyTimeschedule(controllerId, (UInt16)0, timeSchedules, true);
        }

        public void ProcessDownloadTriggersAndMacros(UInt32 controllerId, List<Trigger> triggers, List<Procedure> procedures, List<int> proceduresToClear)
        {
        }

        protected override void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1)
        {
        }
        /// <summary>
        /// Executes all the Event Triggers for the attribute message in the SQL Table
        /// </summary>
        /// <param name="eventCode">The Eventcode of the attribute to check</param>
        /// <param name="address">The address of the attribute</param>
        /// <param name="logged">Whetther the attribute that fell was logged (all logged attributes have to be checked)</param>
        protected override void ExecuteEventTriggers(string eventCode, string address, bool logged)
        {
            try
            {
                // A local copy is needed because read_info takes the path by ref.
                string fileName = DriverIniPath;
                // Only the event codes in SPECIAL_SHELL_EVENT are looked up. Every other code
                // leaves without doing anything.
                if (SPECIAL_SHELL_EVENT.Contains(eventCode))
                {
                    // The driver's own INI file, named after DriverNumber, is looked up with the
                    // event code and the device address. An empty result means no command is
                    // linked to that address.
                    string exe = _functions.read_info(ref fileName, eventCode, address, false);
                    if (!string.IsNullOrEmpty(exe))
                    {
                        Logger.Info($"Linked command for Address :{address}; EventCode : {eventCode}; Command to execute :{exe}");
                        // The linked command starts hidden through the shell, and this method does
                        // not wait for it. A failure to start it is logged by the catch below.
                        var si = new ProcessStartInfo(exe) { WindowStyle = ProcessWindowStyle.Hidden, CreateNoWindow = true, UseShellExecute = true };
                        Process.Start(si);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Executes the update action based on the db command for the reader
        /// </summary>
        /// <param name="controllerID">UDL controller id</param>
        /// <param name="doorID">The door address to execute the command</param>
        /// <param name="mode">The db command to execute</param>
        protected override void ExecuteReaderCommand(UInt32 controllerID, string doorID, int mode)
        {
            try
            {
                // doorID must be decimal text that fits in a UInt16. Otherwise the parse throws
                // and the command is only logged.
                UInt16 doorId = UInt16.Parse(doorID);
                ReaderMode nMode = ReaderMode.UNKNOWN;
                // Translates GUI command numbers into panel reader modes. For example, UNLOCK
                // becomes TEMP_UNLOCK and DISABLE_APB becomes FIRST_IN.
                switch (mode)
                {
                    case (int)UDLGuiCommands.ARM_SCHEDULE:
                        nMode = ReaderMode.SECURE;
                        break;
                    case (int)UDLGuiCommands.DISARM_SCHEDULE:
                        nMode = ReaderMode.Lockdown;
                        break;
                    case (int)UDLGuiCommands.UNLOCK_SCHEDULE:
                        nMode = ReaderMode.Unlock;
                        break;
                    case (int)UDLGuiCommands.ARM:
                        nMode = ReaderMode.FREEZE;
                        break;
                    case (int)UDLGuiCommands.DISARM:
                        nMode = ReaderMode.ACCESS;
                        break;
                    case (int)UDLGuiCommands.UNLOCK:
                        nMode = ReaderMode.TEMP_UNLOCK;
                        break;
                    case (int)UDLGuiCommands.LOCK:
                        nMode = ReaderMode.TEMP_LOCK;
                        break;
                    case (int)UDLGuiCommands.DISABLE_APB:
                        nMode = ReaderMode.FIRST_IN;
                        break;
                    case (int)UDLGuiCommands.READER_ARMED_MOMENTARY_UNLOCK:
                        nMode = ReaderMode.UNLOCKONCE;
                        break;

                }
                // Command numbers not listed above leave the mode UNKNOWN, and nothing is sent to
                // the panel.
                if (nMode != ReaderMode.UNKNOWN)
                {
                    Manager.ChangeReaderMode(controllerID, doorId, nMode);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Parses the door number and asks the manager to confirm that door. Parse and manager
        /// errors are logged, not thrown.
        /// </summary>
        protected void ConfirmDoor(uint controllerID, string doorID)
        {
            try
            {
                UInt16 doorId = UInt16.Parse(doorID);
                Manager.ConfirmDoor(controllerID, doorId);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Parses the door number and asks the manager to sync that door. As with the other door
        /// helpers, errors are logged rather than passed to the caller.
        /// </summary>
        protected void SyncDoor(uint controllerID, string doorID)
        {
            try
            {
                UInt16 doorId = UInt16.Parse(doorID);
                Manager.SyncDoor(controllerID, doorId);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Parses the door number and asks the manager to remove that door. A bad door number is
        /// logged and nothing is sent.
        /// </summary>
        protected void RemoveDoor(uint controllerID, string doorID)
        {
            try
            {
                UInt16 doorId = UInt16.Parse(doorID);
                Manager.RemoveDoor(controllerID, doorId);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Parses the door number and switches panic mode on or off for that door through the
        /// manager. Errors are logged only.
        /// </summary>
        protected void SetPanicMode(uint controllerID, string doorID, bool panicOn)
        {
            try
            {
                UInt16 doorId = UInt16.Parse(doorID);
                Manager.SetPanicMode(controllerID, doorId, panicOn);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }


        /// <summary>
        /// Processes the GUI commands that need handling specific to the DSR driver.
        /// </summary>
        /// <param name="splitString">The commond parameters to use</param>
        /// <returns>True is a known command, false if not.</returns>
        protected override bool ExecuteSpecialCommandProcessing(string[] splitString)
        {
            // Returns false only for commands this method does not handle. There is no try/catch
            // here, so a parse or database error in a handled command reaches the caller.
            bool isKnownCommand = true;
            UDLGuiCommands cmdValue = (UDLGuiCommands)(-1);
            // The first element is either a command word such as "lockswap" or a number that is
            // cast to UDLGuiCommands, and that decides which switch runs.
            if (!int.TryParse(splitString[0], out int outCmd))
            {
                switch (splitString[0])
                {
                    case "lockswap":
                        // lockswap takes the controller and then the two sub-controllers whose
                        // lock ids are exchanged. For example, "lockswap 3 5 7" swaps the locks on
                        // sub-controllers 5 and 7 of controller 3.
                        UInt32 controllerId = UInt32.Parse(splitString[1]);
                        UInt32 subcontrollerA = UInt32.Parse(splitString[2]);
                        UInt32 subcontrollerB = UInt32.Parse(splitString[3]);

                        using (DbConnection connection = DbFactory.CreateConnection())
                        using (DbCommand command = DbFactory.CreateCommand())
                        using (DbDataAdapter dataAdapter = DbFactory.CreateDataAdapter())
                        {
                            connection.ConnectionString = DBConnString;
                            connection.Open();

                            command.Connection = connection;
                            SetAppRole(command);

                            // Reads reader R1 of both sub-controllers, with each address built as
                            // DriverId.controller.sub.R1.
                            command.CommandText = String.Format("SELECT address, sub_controller_address, alarm_mm, ack_mm FROM DEVICES WHERE ADDRESS IN " +
                                "('{0}.{1}.{2}.R1','{3}.{4}.{5}.R1');", DriverId, controllerId, subcontrollerA, DriverId, controllerId, subcontrollerB);
                            dataAdapter.SelectCommand = command;

                            DataTable dtDevices = new DataTable();
                            dataAdapter.Fill(dtDevices);


                            // The swap happens only when both readers are found. If one is
                            // missing, or both numbers name the same sub-controller and only one
                            // row comes back, nothing changes.
                            if (dtDevices.Rows.Count == 2)
                            {
                                // Rows come back in no fixed order, so A's row is found by
                                // comparing addresses without regard to case. B is then the other
                                // row, 1 - aRow.
                                int aRow = Convert.ToString(dtDevices.Rows[0]["address"]).Equals($"{DriverId}.{controllerId}.{subcontrollerA}.R1", StringComparison.OrdinalIgnoreCase) ? 0 : 1;
                                string subALockId = Convert.ToString(dtDevices.Rows[aRow]["alarm_mm"]);
                                string subBLockId = Convert.ToString(dtDevices.Rows[1 - aRow]["alarm_mm"]);

                                string readerAAddress = Convert.ToString(dtDevices.Rows[aRow]["address"]);
                                string readerBAddress = Convert.ToString(dtDevices.Rows[1 - aRow]["address"]);


                                Logger.Info("Swapping Locks... Command : " + String.Join(" ", splitString));
                                Logger.Info($"Controller:{controllerId}; Before: Reader Address:[{readerAAddress}], LockId:[{subALockId}]; Read Address:[{readerBAddress}], LockId:[{subBLockId}]");

                                // Both updates run as one parameterised batch. B's lock id goes
                                // onto A's reader and A's lock id onto B's reader.
                                command.CommandText = "UPDATE devices SET alarm_mm = @lockB WHERE address = @readerA;" +
                                    "UPDATE devices SET alarm_mm = @lockA WHERE address = @readerB;";
                                AddSqlParameter(command, "@lockA", subALockId);
                                AddSqlParameter(command, "@lockB", subBLockId);
                                AddSqlParameter(command, "@readerA", readerAAddress);
                                AddSqlParameter(command, "@readerB", readerBAddress);
                                command.ExecuteNonQuery();
                                // Clears the parameters so the command does not carry them into
                                // any later use.
                                command.Parameters.Clear();

                                // Tells the manager where each lock now sits, matching the
                                // database: lock A moves to sub-controller B and lock B to
                                // sub-controller A.
                                Manager.UpdateLockInfo(controllerId, new DSRLockInfo() { LockId = subALockId, SubcontrollerAddress = subcontrollerB });
                                Manager.UpdateLockInfo(controllerId, new DSRLockInfo() { LockId = subBLockId, SubcontrollerAddress = subcontrollerA });
                            }
                        }
                        break;
                    default:
                        isKnownCommand = false;
                        break;
                }
            }
            else
            {
                cmdValue = (UDLGuiCommands)outCmd;
                switch (cmdValue)
                {
                    // SHUTDOWN does nothing here but still counts as a known command, so the
                    // method returns true for it.
                    case UDLGuiCommands.SHUTDOWN:
                        break;
                    case UDLGuiCommands.SYNC_DOOR:      // 108
                        // For the door commands the controller is at index 2 and the door at index
                        // 3. Index 1 is not read.
                        UInt32 controllerId = UInt32.Parse(splitString[2]);
                        string doorId = splitString[3];
                        SyncDoor(controllerId, doorId);
                        break;
                    case UDLGuiCommands.CONFIRM_DOOR:   // 109:
                        controllerId = UInt32.Parse(splitString[2]);
                        doorId = splitString[3];
                        ConfirmDoor(controllerId, doorId);
                        break;
                    case UDLGuiCommands.REMOVE_DOOR:    // 110:
                        controllerId = UInt32.Parse(splitString[2]);
                        doorId = splitString[3];
                        RemoveDoor(controllerId, doorId);
                        break;
                    case UDLGuiCommands.SET_UNLOCK_SCHEDULE: // 120:
                        {
                            // Index 1 is a dotted address whose second part is the controller
                            // number, so "4.12" gives controller 12.
                            uint controller = UInt32.Parse(splitString[1].Split('.')[1]);
                            List<DsrDoorSchedule> galaxyListOfSchedules = new List<DsrDoorSchedule>();
                            // Creates groups 1 to 63, one per possible secured area id, with only
                            // GroupID set.
                            for (int groupId = 1; groupId < 64; ++groupId)
                            {
                                galaxyListOfSchedules.Add(new DsrDoorSchedule() { GroupID = groupId});
                            }


                            using (DbConnection connection = DbFactory.CreateConnection())
                            using (DbCommand command = DbFactory.CreateCommand())
                            using (DbDataAdapter dataAdapter = DbFactory.CreateDataAdapter())
                            {
                                string controllerUnid = $"{DriverId}.{controller}";

                                connection.ConnectionString = DBConnString;
                                connection.Open();

                                command.Connection = connection;
                                SetAppRole(command);

                                // Selects every reader on this controller that belongs to a
                                // secured area (group_id not 0) of the same controller, together
                                // with that area's time schedule.
                                command.CommandText = $"SELECT d.address, d.alarm_mm, d.description, d.group_id, sa.time_schedule AS sa_time_schedule, sa.id AS sa_id " +
                                    $"FROM devices d join secured_areas sa ON d.group_id = sa.id WHERE d.address LIKE '{controllerUnid}.%.R%' AND group_id <> 0 AND sa.address = '{controllerUnid}';";
                                dataAdapter.SelectCommand = command;

                                DataTable dtDevices = new DataTable();
                                dataAdapter.Fill(dtDevices);

                                foreach (DataRow row in dtDevices.Rows)
                                {
                                    int timeScheduleId = Convert.ToInt32(row["sa_time_schedule"]);
                                    int securedArea = Convert.ToInt32(row["group_id"]);
                                    string lockId = Convert.ToString(row["alarm_mm"]);


                                    // Readers are filed by secured area. The group takes the first
                                    // nonzero area schedule seen, and each non-empty lock id joins
                                    // that group's door list.
                                    DsrDoorSchedule doorGroup = galaxyListOfSchedules.FirstOrDefault(x => x.GroupID == securedArea);

                                    // Get the door group and if it hasn't been set, set it for the first one in the list.
                                    if (doorGroup.TimeScheduleId == 0)
                                        doorGroup.TimeScheduleId = timeScheduleId;

                                    if (!String.IsNullOrEmpty(lockId))
                                        doorGroup.DoorsInSchedule.Add(lockId);
                                }
                                // All 63 groups are sent, including groups that no door belongs
                                // to.
                                Manager.SetUnlockSchedule(controller, galaxyListOfSchedules);

                            }
                            break;
                        }
                    case UDLGuiCommands.DOWNLOAD_DOOR_SCHEDULE:   // 1120
                        {
                            // Download the default door schedule to all doors
                            uint controller = UInt32.Parse(splitString[1].Split('.')[1]);
                            // Creates groups 1 to MAX_TIMESCHEDULE - 1, each with its group id
                            // also used as its time schedule id, so doors are grouped by their own
                            // door schedule number.
                            List<DsrDoorSchedule> galaxyListOfSchedules = new List<DsrDoorSchedule>();
                            for (int groupId = 1; groupId < MAX_TIMESCHEDULE; ++groupId)
                            {
                                galaxyListOfSchedules.Add(new DsrDoorSchedule() { GroupID = groupId, TimeScheduleId = groupId});
                            }


                            using (DbConnection connection = DbFactory.CreateConnection())
                            using (DbCommand command = DbFactory.CreateCommand())
                            using (DbDataAdapter dataAdapter = DbFactory.CreateDataAdapter())
                            {
                                connection.ConnectionString = DBConnString;
                                connection.Open();

                                command.Connection = connection;

                                // Joining the devices with readers, because the readers and keypads are 1:1
                                command.CommandText = "SELECT a.address AS DoorAddress, b.address AS ReaderAddress, a.time_schedule AS DoorSchedule," +
                                    $"b.alarm_mm AS LockId FROM devices a JOIN devices b ON a.sub_controller_address = b.sub_controller_address " +
                                    $"WHERE a.address LIKE '{DriverId}.{controller}.%.D%' AND b.address LIKE '{DriverId}.{controller}.%.R%'" +
                                    $" AND a.time_schedule <> 0;";

                                dataAdapter.SelectCommand = command;

                                DataTable dtDevices = new DataTable();
                                dataAdapter.Fill(dtDevices);

                                // Each door row is filed under the group whose id equals the
                                // door's time_schedule. Doors with schedule 0 were already left
                                // out by the query.
                                foreach (DataRow row in dtDevices.Rows)
                                {
                                    int timeSchedule = Convert.ToInt32(row["DoorSchedule"]);
                                    string lockId = Convert.ToString(row["LockId"]);


                                    // Rows pair a door with every reader on the same
                                    // sub-controller, so a sub-controller with one reader gives
                                    // one lock id per door.
                                    DsrDoorSchedule doorGroup = galaxyListOfSchedules.FirstOrDefault(x => x.GroupID == timeSchedule);

                                    if (!String.IsNullOrEmpty(lockId))
                                        doorGroup.DoorsInSchedule.Add(lockId);

                                }

                                // Sends every group to the panel, including groups that no door
                                // belongs to.
                                Manager.SetUnlockSchedule(controller, galaxyListOfSchedules);

                            }
                            break;
                        }

                    case UDLGuiCommands.ACTIVATE_BUTTON:   // 307:
                        {
                            // Index 1 is the controller, index 2 the door and index 4 the panic
                            // flag, where 1 turns panic mode on and any other number turns it off.
                            // Index 3 is not read.
                            UInt32 ctrlId = UInt32.Parse(splitString[1]);
                            string subAddress = splitString[2];
                            bool panicModeOn = int.Parse(splitString[4]) == 1 ? true : false;

                            SetPanicMode(ctrlId, subAddress, panicModeOn);

                            break;
                        }
                    case UDLGuiCommands.PULSE_READER:   // 308:
                        {
                            UInt32 ctrlId = UInt32.Parse(splitString[1]);
                            // The incoming number is halved with integer division to get the door,
                            // so both 6 and 7 map to door 3.
                            int readerDoorId = UInt16.Parse(splitString[2]) / 2;
                            // The raw GUI command number is passed on, and ExecuteReaderCommand
                            // maps it to a reader mode or ignores it.
                            int mode = int.Parse(splitString[3]);
                            ExecuteReaderCommand(ctrlId, readerDoorId.ToString(), mode);

                            break;
                        }
                    case UDLGuiCommands.DSR_REFRESH:   // 309:
                        {
                            UInt32 ctrlId = UInt32.Parse(splitString[1]);
                            // Only the controller at index 1 is needed; the manager refreshes the
                            // door schedules for that controller.
                            Manager.RefreshDoorSchedule(ctrlId);
                            break;
                        }
                    case UDLGuiCommands.SIMULATE_READ_CARD:   // 311:
                        {
                            UInt32 ctrlId = UInt32.Parse(splitString[1]);
                            int readerDoorId = UInt16.Parse(splitString[2]) / 2;
                            // A simulated card read becomes a momentary unlock of the same door,
                            // and the number is halved as for PULSE_READER.
                            ExecuteReaderCommand(ctrlId, readerDoorId.ToString(), (int)UDLGuiCommands.READER_ARMED_MOMENTARY_UNLOCK);

                            break;
                        }
                    case UDLGuiCommands.SET_CARDTYPE_LIST:  // 910:
                        // Reloads CardTypeMap from the formats table so that credentials
                        // downloaded later use the current id to name mapping.
                        RefreshCardTypeList();
                        break;

                    case UDLGuiCommands.RESET_RELAY_SCHEDULES:
                        // Reuses the controllerId variable declared in the SYNC_DOOR case, since
                        // switch sections share one scope. The controller number is at index 2.
                        controllerId = UInt32.Parse(splitString[2]);

                        using (DbConnection connection = DbFactory.CreateConnection())
                        using (DbCommand command = DbFactory.CreateCommand())
                        using (DbDataAdapter dataAdaper = DbFactory.CreateDataAdapter())
                        {
                            connection.ConnectionString = DBConnString;
                            connection.Open();

                            command.Connection = connection;

                            // Pairs each region 1 time schedule that is not a holiday schedule and
                            // has an end time with every region 1 holiday whose type is positive.
                            // Each row is one interval of one schedule for one holiday.
                            command.CommandText = @"SELECT * FROM timeschedules a INNER JOIN holidays b ON a.region_id = b.region_id WHERE a.region_id = 1 AND end_time <> '0000' AND end_time <> '' AND a.holiday = 0 AND b.holiday_type > 0;";

                            dataAdaper.SelectCommand = command;
                            DataTable dtHolidays = new DataTable();
                            dataAdaper.Fill(dtHolidays);

                            List<SubtractiveSchedule> subSchedules = new List<SubtractiveSchedule>();
                            foreach (DataRow row in dtHolidays.Rows)
                            {
                                int timeScheduleId = Convert.ToInt32(row["timeschedule_id"]);
                                DateTime holidayStart = Convert.ToDateTime(row["holiday_date"]);
                                int holidayDuration = Convert.ToInt32(row["holiday_duration"]);
                                int instervalStart = Convert.ToInt32(row["begin_Time"]);
                                int intervalEnd = Convert.ToInt32(row["end_time"]);
                                int dayInterval = Convert.ToInt32(row["interval"]);
                                string description = Convert.ToString(row["description"]);
                                int tHolidayId = Convert.ToInt32(row["holiday_id"]);

                                // Rows are folded into one SubtractiveSchedule per time schedule
                                // id, and within it one SubtractiveHoliday per holiday id. Each
                                // row's interval is added to its holiday.
                                SubtractiveSchedule currentSchedule = subSchedules.FirstOrDefault(x => x.ScheduleID == timeScheduleId);
                                if (currentSchedule == null)
                                {
                                    currentSchedule = new SubtractiveSchedule() { ScheduleID = timeScheduleId };
                                    subSchedules.Add(currentSchedule);
                                }
                                SubtractiveHoliday currentHoliday = currentSchedule.Holidays.FirstOrDefault(x => x.HolildayID == tHolidayId);
                                if (currentHoliday == null)
                                {
                                    // The end date is the start date plus holiday_duration days,
                                    // so a two-day holiday starting on a Monday ends on Wednesday.
                                    currentHoliday = new SubtractiveHoliday() { HolildayID = tHolidayId, StartDate = holidayStart, EndDate = holidayStart.AddDays(holidayDuration), NumberOfDays = holidayDuration };
                                    currentSchedule.Holidays.Add(currentHoliday);
                                }
                                TimeInterval newInterval = new TimeInterval() { StartTime = instervalStart, StopTime = intervalEnd };
                                currentHoliday.Intervals.Add(newInterval);
                            }
                            // The grouped schedules are sent in one call; an empty list is sent if
                            // no row matched.
                            Manager.AddOrModifySubtractiveSchedule(controllerId, subSchedules);
                        }
                        break;

                    default:
                        isKnownCommand = false;
                        break;
                }
            }
            // True unless a default branch above cleared it.
            return isKnownCommand;
        }

        /// <summary>
        /// This is an override of the base GetControllerMessageQueue call.  Because the global DalleMex thread
        /// is merely calling a GetQueue on the driver with the controllerId, and the driver has to keep track of all
        /// particular objects for every controller, we can't just rely on the driver to keep the queue where it lives,
        /// we have to map the queue over to the driver.
        /// </summary>
        /// <param name="controllerId">The controller who's Message Queue we are trying to pull down.</param>
        /// <returns>The Message Queue for the passed in controller.</returns>
        protected override ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId)
        {
            // The queue belongs to the manager, which keeps one per controller, so events it
            // collects for a controller come back here.
            return Manager.GetEventQueue(controllerId);
        }

        protected override void LoadAdditionalSettings()
        {
        }
        /// <summary>
        /// Goes through ExecuteReaderCommand, so doorID must parse as a UInt16, and failures are
        /// logged there.
        /// </summary>
        protected override void MomentaryUnlock(uint controllerID, string doorID)
        {
            // The DSR supports a momentary unlock, so the reader is sent a momentary unlock rather than a request to exit.
            ExecuteReaderCommand(controllerID, doorID, (int)UDLGuiCommands.READER_ARMED_MOMENTARY_UNLOCK);
        }
        protected override void PollController(uint controllerId, bool startPolling)
        {

        }

        /// <summary>
        /// Populates the Controllers based on the Driver and the Drivers .ini File
        /// </summary>
        protected override void PopulateInitialControllers()
        {
            // Declared outside the try so the catch can log the failing controller. An error ends
            // the loop, so controllers after the failing one are not added.
            uint controllerAddress = 0;
            try
            {
                using (DbConnection connection = DbFactory.CreateConnection())
                using (DbCommand command = DbFactory.CreateCommand())
                using (DbDataAdapter dataAdaper = DbFactory.CreateDataAdapter())
                {
                    connection.ConnectionString = DBConnString;
                    connection.Open();

                    command.Connection = connection;
                    // SetAppRole runs on the command before the queries, as in the other database
                    // blocks that call it.
                    SetAppRole(command);

                    // Loads only controllers of type 28000 that belong to this driver.
                    command.CommandText = $"SELECT * FROM controllers WHERE controller_type = '28000' AND driver_id = {DriverId}";
                    dataAdaper.SelectCommand = command;
                    DataTable dtControllers = new DataTable();
                    dataAdaper.Fill(dtControllers);

                    foreach (DataRow row in dtControllers.Rows)
                    {
                        Dictionary<string, object> detailsProperties = new Dictionary<string, object>();

                        bool secureControl = false;

                        controllerAddress = Convert.ToUInt32(row["Controller_Address"]);
                        string description = Convert.ToString(row["EC_1_Name"]);

                        // A null baud_rate becomes 443 and a zero becomes 8080, since
                        // secureControl is false at this point. The result is passed to
                        // AddController.
                        int baudrate = Convert.ToInt32(row["baud_rate"] == DBNull.Value ? 443 : row["baud_rate"]);
                        if (baudrate == 0)
                             baudrate = secureControl ? 8443 : 8080;

                        bool pollControllerAction = Convert.ToBoolean(row["poll"]);
                        int controllerModel = Convert.ToInt32(row["Model"]);
                        // The Model column is cast straight to DsrServerVersion and stored in the
                        // details under "ServerType".
                        DsrServerVersion? serverType = (DsrServerVersion)controllerModel;

                        detailsProperties.Add("ServerType", serverType);


                        List<DSRLockInfo> lockInfo = new List<DSRLockInfo>();

                        // The two queries are, which locks are in the DB, and all the LastReceivedEvent properties for sub controllers
                        DataSet ds = new DataSet();
                        // Two result sets in one batch. The first holds the controller's readers
                        // with lock id (alarm_mm) and serial (ack_mm). The second holds the stored
                        // LastReceivedEvent values for its sub-controllers. Fill puts them in
                        // tables 0 and 1.
                        command.CommandText = $"SELECT address, sub_controller_address, alarm_mm, ack_mm FROM DEVICES WHERE ADDRESS LIKE '{DriverId}.{controllerAddress}.%' " +
                            $"AND device_type='Reader';" +
                            $"SELECT address, propName, stringVal from hardware_properties where address like '{DriverId}.{controllerAddress}.%' " +
                            $"AND propName = 'LastReceivedEvent';";
                        dataAdaper.SelectCommand = command;
                        dataAdaper.Fill(ds);
                        DataTable dtLocks = ds.Tables[0];
                        EnumerableRowCollection<DataRow> dtLastEventTimes = ds.Tables[1].AsEnumerable();
                        foreach (DataRow lockRow in dtLocks.Rows)
                        {
                            DSRLockInfo lockConfig = new DSRLockInfo();
                            lockConfig.LockId = Convert.ToString(lockRow["alarm_mm"]);
                            // sub_controller_address is dotted, and its third part is the
                            // sub-controller number, so "4.2.9" gives 9.
                            string[] addressSplit = Convert.ToString(lockRow["sub_controller_address"]).Split('.');
                            lockConfig.SubcontrollerAddress = UInt32.Parse(addressSplit[2]);
                            lockConfig.SerialNumber = Convert.ToString(lockRow["ack_mm"]);

                            // Fetch the last time we got and event from the lock
                            string tSubAddress = $"{DriverId}.{controllerAddress}.{lockConfig.SubcontrollerAddress}";
                            // The sub-controller address is rebuilt from the parsed number and
                            // compared exactly, case included, with the stored property addresses.
                            DataRow matchedRow = dtLastEventTimes.FirstOrDefault(x => Convert.ToString(x["address"]).Equals(tSubAddress));
                            DateTime tLastEventTime = DateTime.MinValue;
                            // It's possible we don't have a matching row, because the column doesn't exist if this is the first time running or if
                            // we started polling a new lock
                            // We need to parse the DSR INI file for the last event received, which is how previous driver handled it. But that driver also
                            // stored it as a linux timestamp.  This driver has no idea where it came from, so n theory it shouldn't be a linux time stamp
                            if (matchedRow == null)
                            {
                                // With no stored row, the lock's EventDate is read from
                                // dsr2000.ini. A missing or unparsable value leaves
                                // DateTime.MinValue.
                                string iniCheck = DsrIni.Read(lockConfig.LockId, "EventDate");
                                if (!String.IsNullOrEmpty(iniCheck))
                                {
                                    DateTime.TryParse(iniCheck, out tLastEventTime);
                                }

                                // If the value doesn't exist in the INI, we just insert a datetime.minvalue for now, which will be updated when we get a chance to
                                // read the memory off the panel
                                command.CommandText = $"INSERT INTO hardware_properties (address, propname, stringval) VALUES ('{tSubAddress}', 'LastReceivedEvent', '{tLastEventTime.ToString(UConstants.DATE_FORMAT_STRING)}');";
                                // Inserting the row now lets later runs take the else branch, and
                                // gives UpdateLockLastEventTime events a row to update.
                                command.ExecuteNonQuery();
                            }
                            else
                            {
                                // We have a matching row, so get the last event time we stored
                                DateTime.TryParse(Convert.ToString(matchedRow["stringval"]), out tLastEventTime);
                            }
                            lockConfig.LastEventTime = tLastEventTime;

                            lockInfo.Add(lockConfig);
                        }
                        detailsProperties.Add("LockList", lockInfo);

                        // One event buffer per controller address is created once, even for a
                        // controller that is not polled.
                        if (!EventBuffer.ContainsKey(controllerAddress))
                        {
                            EventBuffer.Add(controllerAddress, new ControllerEventBuffer(controllerAddress));
                        }
                        // Only controllers with poll set and a non-empty EC_1_Name are handed to
                        // the manager, together with their lock list and server type.
                        if (pollControllerAction && !String.IsNullOrEmpty(description))
                        {
                            Manager.AddController(description, baudrate, controllerAddress, detailsProperties);
                        }


                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                Logger.Error("Failed to process controller : {0}", controllerAddress);
            }
        }
        protected override void ProcessExecuteMacro(uint controllerId, int macroId)
        {
        }

        protected override void ProcessMaskContact(uint controllerId, UInt16 inputId, DoorMaskType mask)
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

        protected override void ProcessUpgradeFirmware(UInt32 controllerID, UInt32 subcontrollerID, string filePath)
        {
        }

        protected override void SetDriverProperties() { }

        /// <summary>
        /// Routine to refresh the list of card types that the panel
        /// uses when downloading credentials from the panel.
        /// </summary>
        protected void RefreshCardTypeList()
        {
            try
            {
                using (DbConnection connection = DbFactory.CreateConnection())
                using (DbCommand command = DbFactory.CreateCommand())
                using (DbDataAdapter dataAdapter = DbFactory.CreateDataAdapter())
                {
                    connection.ConnectionString = DBConnString;
                    connection.Open();

                    command.Connection = connection;
                    // The query orders rows by format_id, but each id is written into the map by
                    // key, so the order only matters when the same id appears twice, and then the
                    // later row wins.
                    command.CommandText = "SELECT * from vff_formats order by format_id";

                    DataTable CardDataTable = new DataTable();
                    dataAdapter.SelectCommand = command;
                    dataAdapter.Fill(CardDataTable);

                    // The map is cleared only after the query has succeeded, so a connection
                    // failure keeps the previous map. A failure partway through the rows leaves it
                    // partly filled.
                    CardTypeMap.Clear();
                    foreach (DataRow r in CardDataTable.Rows)
                    {
                        string rDescription = r["description"] == System.DBNull.Value ? string.Empty : Convert.ToString(r["description"]);
                        // Rows with no description or no format id are skipped, with -1 as the
                        // marker for a missing id.
                        int rFormatId = r["format_id"] == System.DBNull.Value ? -1 : Convert.ToInt32(r["format_id"]);
                        if (rDescription != String.Empty && rFormatId != -1)
                        {
                            string format = String.Empty;
                            // The long "Assa Lock:  ..." descriptions, with two spaces after the
                            // colon, and the short underscore names map to the same panel format
                            // name.
                            switch (rDescription)
                            {
                                case "Assa Lock:  Corporate 1000":
                                case "Corporate_1000":
                                    format = "CORPORATE_1000";
                                    break;
                                case "Assa Lock:  Corporate 1000 - 48 bit":
                                case "Corporate_1000_48":
                                    format = "CORPORATE_1000_48";
                                    break;
                                case "Assa Lock:  Dallas":
                                case "Dallas":
                                    format = "DALLAS";
                                    break;
                                case "Assa Lock:  HID Proprietary 33 Bit":
                                case "HID_Proprietary_33_bit":
                                    format = "HID_33_BIT_PROPRIETARY";
                                    break;
                                case "Assa Lock:  HID Proprietary 34 Bit":
                                case "HID_Proprietary_34_bit":
                                    format = "HID_34_BIT_PROPRIETARY";
                                    break;
                                case "Assa Lock:  Magstripe":
                                case "Magstripe":
                                    format = "MAGNETIC";
                                    break;
                                case "Magstripe_Track_2":
                                case "Assa Lock:  Magstripe Track 2":
                                    format = "MAGNETIC_TRACK_2";
                                    break;
                                case "Assa Lock:  Mifare 1K":
                                case "Mifare_1K":
                                    format = "MIFARE_CLASSIC_1_K";
                                    break;
                                case "Assa Lock:  Mifare 4K":
                                case "Mifare_4K":
                                    format = "MIFARE_CLASSIC_4_K";
                                    break;
                                case "Assa Lock:  Mifare Desfire":
                                case "Mifare_Desfire":
                                    format = "MIFARE_DESFIRE";
                                    break;
                                case "Assa Lock:  Mifare Ultralight":
                                case "Mifare_Ultralight":
                                    format = "MIFARE_ULTRALIGHT";
                                    break;
                                case "Assa Lock:  PIN":
                                case "PIN":
                                    format = "PIN_CODE";
                                    break;
                                case "Assa Lock:  Prox H10301":
                                case "PROX_H10301":
                                    format = "PROX_H_10301";
                                    break;
                                case "Assa Lock:  Prox H10302":
                                case "PROX_H10302":
                                    format = "PROX_H_10302";
                                    break;
                                case "Assa Lock:  Prox H10304":
                                case "PROX_H10304":
                                    format = "PROX_H_10304";
                                    break;
                                case "Assa Lock:  Prox RAW":
                                case "PROX_Raw":
                                    format = "PROX_RAW";
                                    break;
                                case "Assa Lock:  SID 0 CID 32":
                                case "SID_0_CID_32":
                                    format = "SID_0_CID_32";
                                    break;
                                case "Assa Lock:  SID 0 CID 64":
                                case "SID_0_CID_64":
                                    format = "SID_0_CID_64";
                                    break;
                                case "Assa Lock:  SID 32 CID 32":
                                case "SID_32_CID_32":
                                    format = "SID_32_CID_32";
                                    break;
                                case "Assa Lock:  Solid Dallas":
                                case "Solid_Dallas":
                                    format = "SOLID_DALLAS";
                                    break;
                            }
                            // A description not listed above leaves the format empty, and the id
                            // is still stored. ProcessSingleUser then uses that empty name instead
                            // of the registry default.
                            CardTypeMap[rFormatId] = format;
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
        /// Uses the same name table as RefreshCardTypeList, but null, empty and unrecognised names
        /// give "UNKNOWN" instead of an empty string. A name added to only one of the two switches
        /// is not recognised by the other.
        /// </summary>
        protected string RegistryCredTypeConverter(string credType)
        {
            string format = String.Empty;

            switch (credType)
            {
                case "Assa Lock:  Corporate 1000":
                case "Corporate_1000":
                    format = "CORPORATE_1000";
                    break;
                case "Assa Lock:  Corporate 1000 - 48 bit":
                case "Corporate_1000_48":
                    format = "CORPORATE_1000_48";
                    break;
                case "Assa Lock:  Dallas":
                case "Dallas":
                    format = "DALLAS";
                    break;
                case "Assa Lock:  HID Proprietary 33 Bit":
                case "HID_Proprietary_33_bit":
                    format = "HID_33_BIT_PROPRIETARY";
                    break;
                case "Assa Lock:  HID Proprietary 34 Bit":
                case "HID_Proprietary_34_bit":
                    format = "HID_34_BIT_PROPRIETARY";
                    break;
                case "Assa Lock:  Magstripe":
                case "Magstripe":
                    format = "MAGNETIC";
                    break;
                case "Magstripe_Track_2":
                case "Assa Lock:  Magstripe Track 2":
                    format = "MAGNETIC_TRACK_2";
                    break;
                case "Assa Lock:  Mifare 1K":
                case "Mifare_1K":
                    format = "MIFARE_CLASSIC_1_K";
                    break;
                case "Assa Lock:  Mifare 4K":
                case "Mifare_4K":
                    format = "MIFARE_CLASSIC_4_K";
                    break;
                case "Assa Lock:  Mifare Desfire":
                case "Mifare_Desfire":
                    format = "MIFARE_DESFIRE";
                    break;
                case "Assa Lock:  Mifare Ultralight":
                case "Mifare_Ultralight":
                    format = "MIFARE_ULTRALIGHT";
                    break;
                case "Assa Lock:  PIN":
                case "PIN":
                    format = "PIN_CODE";
                    break;
                case "Assa Lock:  Prox H10301":
                case "PROX_H10301":
                    format = "PROX_H_10301";
                    break;
                case "Assa Lock:  Prox H10302":
                case "PROX_H10302":
                    format = "PROX_H_10302";
                    break;
                case "Assa Lock:  Prox H10304":
                case "PROX_H10304":
                    format = "PROX_H_10304";
                    break;
                case "Assa Lock:  Prox RAW":
                case "PROX_Raw":
                    format = "PROX_RAW";
                    break;
                case "Assa Lock:  SID 0 CID 32":
                case "SID_0_CID_32":
                    format = "SID_0_CID_32";
                    break;
                case "Assa Lock:  SID 0 CID 64":
                case "SID_0_CID_64":
                    format = "SID_0_CID_64";
                    break;
                case "Assa Lock:  SID 32 CID 32":
                case "SID_32_CID_32":
                    format = "SID_32_CID_32";
                    break;
                case "Assa Lock:  Solid Dallas":
                case "Solid_Dallas":
                    format = "SOLID_DALLAS";
                    break;
                default:
                    format = "UNKNOWN";
                    break;

            }

            return format;
        }

        #endregion

        #region Abstract methods not supported by the Driver

        protected override void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer)
        {
        }

        #endregion
        #region Assa DSR Specific functions

        /// <summary>
        /// This is an override of the base ExeucteSpecialEventProcessing.  In this particular Driver, we have 
        /// a case statement for each particular Event Code that Falls into this Driver.  Allowing us to 
        /// create custom processing for each event.
        /// </summary>
        /// <param name="evt">The Event</param>
        /// <returns>True to continue processing the event, false to drop the event.</returns>
        protected override bool ExeucteSpecialEventProcessing(UEventArgs evt)
        {
            // Returns whether the event goes on to normal processing. On an error it returns the
            // value set so far, which is true unless the case had already set it to false.
            bool continueProcessing = true;
            try
            {
                using (DbConnection connection = DbFactory.CreateConnection())
                using (DbCommand command = DbFactory.CreateCommand())
                using (DbDataAdapter adapter = DbFactory.CreateDataAdapter())
                {
                    connection.ConnectionString = UBaseService.DBConnString;
                    connection.Open();
                    command.Connection = connection;
                    string eventCode = evt.EventCode;
                    switch (eventCode)
                    {
                        // Card Not In The System
                        // I've set up the code to look, first, if the record exists in the DB and continue at that point.
                        // There is going to be other issues related to this code, if the personnel record does exist in the panel
                        // additional issues will arise as a result, but this will rectify some of the concern.
                        case "RO009":
                            {
                                // Card-not-in-system events are always dropped here. When the
                                // card's holder may use this reader, a personnel download is
                                // requested so the panel receives the card.
                                continueProcessing = false;

                                // The lock's reader is always R1 of the event's sub-controller.
                                string address = $"{UBaseService.DriverId}.{evt.ControllerID}.{evt.SubControllerID}.R1";
                                command.CommandText = "SELECT record_id from credentials where credential_number = @cardNumber";
                                AddSqlParameter(command, "@cardNumber", evt.Data2);
                                // Data2 holds the card number, passed as a parameter. No matching
                                // credential ends the case without any download.
                                object dbRecordId = command.ExecuteScalar();
                                command.Parameters.Clear();
                                if (dbRecordId != null && dbRecordId != System.DBNull.Value)
                                {
                                    int recordId = Convert.ToInt32(dbRecordId);

                                    command.CommandText = $"SELECT region_id from regions where address ='{DriverId}.{evt.ControllerID}'";
                                    // The region of this controller limits the personnel check
                                    // below to records in the same region.
                                    int regionId = Convert.ToInt32(command.ExecuteScalar());

                                    // The access levels that hold the reader, directly or through an access group
                                    DataTable dtAcls = new DataTable();
                                    // This is an inner join, so a level is found only when its
                                    // acrg_id matches a row in acrg.
                                    command.CommandText = $"SELECT a.acl_id FROM acl a JOIN acrg b ON a.acrg_id = b.acrg_id WHERE a.device_address='{address}' OR b.device_address = '{address}';";
                                    adapter.SelectCommand = command;
                                    adapter.Fill(dtAcls);

                                    if (dtAcls.Rows.Count > 0)
                                    {
                                        StringBuilder aclFilter = new StringBuilder();
                                        foreach (DataRow aclRow in dtAcls.Rows)
                                        {
                                            int aclId = Convert.ToInt32(aclRow["acl_id"]);
                                            if (aclFilter.Length > 0)
                                                aclFilter.Append(" OR ");
                                            // Builds one OR term per level over the 32 acl
                                            // columns, so levels 4 and 9 give "4 IN (acl1, ...) OR
                                            // 9 IN (acl1, ...)".
                                            aclFilter.Append($"{aclId} IN (acl1, acl2, acl3, acl4, acl5, acl6, acl7, acl8, acl9, acl10, acl11, acl12, acl13, acl14, acl15, acl16, acl17, acl18, acl19, acl20, acl21, acl22, acl23, acl24, acl25, acl26, acl27, acl28, acl29, acl30, acl31, acl32) ");
                                        }

                                        // Check if the personnel record has one of those access levels in the region of the door
                                        command.CommandText = $"SELECT COUNT(*) FROM personnel_rec where record_id ={recordId} AND region={regionId} AND ({aclFilter});";
                                        // Any matching personnel record counts, since the query
                                        // counts rows for that record id.
                                        bool match = Convert.ToInt32(command.ExecuteScalar()) > 0;

                                        if (match)
                                        {
                                            // The download names the personnel record and its
                                            // region, and the last three arguments are empty.
                                            _functions.Download_Manager("Is_Personnel", recordId.ToString(), $"{regionId}", "", "");
                                        }
                                    }
                                }

                                break;
                            }
                        case "DO999":
                            {
                                // The lock reported whether it is online; only powered locks change the state of the lock
                                string lockOnline = evt.ExtraData["OnlineStatus"];
                                string powerType = evt.ExtraData["LockType"];
                                string stateAddress = $"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}";
                                command.CommandText = $"SELECT state FROM states WHERE address = '{stateAddress}'";
                                // The state is queried once to test that a row exists and again to
                                // read it.
                                if (command.ExecuteScalar() != null)
                                {
                                    int currentState = Convert.ToInt32(command.ExecuteScalar());
                                    // Only PoE locks whose reported status differs from the stored
                                    // state are rewritten: online becomes DO199 with state 28100,
                                    // offline becomes DO099 with state 0. In those cases the event
                                    // is also marked not to continue. Status text other than
                                    // "true" or "false" changes nothing.
                                    switch (lockOnline)
                                    {
                                        case "true":
                                            if (currentState != 28100 && powerType.Equals("poe", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                evt.EventCode = "DO199";
                                                evt.DeviceID = 28100;
                                                continueProcessing = false;
                                            }
                                            break;
                                        case "false":
                                            if (currentState != 0 && powerType.Equals("poe", StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                evt.EventCode = "DO099";
                                                evt.DeviceID = 0;
                                                continueProcessing = false;
                                            }
                                            break;
                                    }
                                }
                                break;
                            }
                        case "SE099":
                            // I believe we get this event when the new lock is communicating with the panel before we bring it online on the
                            // Integration Server.  The notable things to happen are the driver creating a new sub-controller,
                            // new deivce devices in the DB for the Lock, Request To Exit,  Door Strike, Door Contact, Reader inside of it.
                            // I think we may have to refresh the panel at some point, but that could wait for it to be authorized.
                            string lockUniqId = evt.DeviceUnid; //The Unid associated with the Lock Reader
                            string lockDescription = evt.ExtraData["Description"];  //Last Known Description
                            string serialNumber = evt.ExtraData["SerialNumber"];
                            string onlineStatus = evt.ExtraData["OnlineStatus"];
                            string syncStatus = evt.ExtraData["SyncStatus"];
                            string confirmStatus = evt.ExtraData["ConfirmedStatus"];
                            string lockType = evt.ExtraData["LockType"];
                            string batteryLevel = evt.ExtraData["BatteryLevel"];
                            string firmwareVersion = evt.ExtraData["FirmwareVersion"];
                            string doorState = evt.ExtraData["DoorState"];

                            // Checks whether any reader on this controller already holds the
                            // reported lock id in alarm_mm.
                            command.CommandText = $"SELECT count(*) FROM devices WHERE address like '{DriverId}.{evt.ControllerID}.%.R%' AND alarm_mm=@lockId";
                            AddSqlParameter(command, "@lockId", evt.DeviceUnid);
                            int existingLock = Convert.ToInt32(command.ExecuteScalar());
                            command.Parameters.Clear();
                            // For a known lock the address uses the event's sub-controller id. A
                            // new lock replaces it with the number chosen below.
                            string lockUnid = $"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}";
                            string subControllerUnid = $"{DriverId}.{evt.ControllerID}";
                            if (existingLock == 0)
                            {
                                // Finds the lowest free sub-controller number by walking the
                                // sorted addresses. With 1, 2 and 4 it stops at 4 and picks 3;
                                // with 1, 2 and 3 it picks 4. The four-digit zero-padded text
                                // sorts the same as the numbers.
                                int scCount = 1;
                                command.CommandText = $"SELECT sub_controller_address from sub_controllers where controller_address = '{DriverId}.{evt.ControllerID}' order by sub_controller_address asc";
                                DbDataReader scRow = command.ExecuteReader();
                                while (scRow.Read())
                                {
                                    // Finds the first free sub controller address because not all of the addresses are in order
                                    if (scCount != Convert.ToInt32(scRow["sub_controller_address"])) {
                                        break;
                                    }
                                    ++scCount;
                                }
                                // The reader must be closed before the same command and connection
                                // run the inserts below.
                                scRow.Close();
                                // Stored as four digits, so 3 becomes "0003", the same padding the
                                // search above relies on.
                                string subControllerAddress = scCount.ToString("D" + 4);
                                lockUnid = $"{DriverId}.{evt.ControllerID}.{scCount}";
                                StringBuilder tincans = new StringBuilder();
                                // The new sub-controller is created as type 28100, named "Lock n"
                                // and set to be polled.
                                command.CommandText = $"INSERT INTO sub_controllers(address, controller_address, sub_controller_address, sub_controller_type, description, poll) VALUES ('{lockUnid}', '{subControllerUnid}', '{subControllerAddress}', '28100', 'Lock {scCount}', 1);";
                                command.ExecuteNonQuery();

                                
                                string deviceAddress = $"{lockUnid}.D1";
                                //Create Door Device
                                command.CommandText = $"INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, momentary_time, Description) VALUES('{deviceAddress}','{lockUnid}','D001', 'Door Lock', 'Door Strike', 5, 'Door 1'); ";
                                // Door strike D1 with a momentary time of 5.
                                command.ExecuteNonQuery();
                                
                                deviceAddress = $"{lockUnid}.I1";
                                //create door contact device
                                command.CommandText = $"INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, shunt_time, Description, input_supervision) VALUES('{deviceAddress}','{lockUnid}','I001', 'Door Contact', 'Door Contact', 5, 'Door 1', 1); ";
                                // Door contact I1 with a shunt time of 5 and input supervision on.
                                command.ExecuteNonQuery();
                                
                                deviceAddress = $"{lockUnid}.R1";
                                //create reader device
                                command.CommandText = $"INSERT INTO DEVICES(address, sub_controller_address, device_address, device, Device_Type, default_reader_mode, Description, alarm_mm, ack_mm) VALUES('{deviceAddress}','{lockUnid}','R001', 'Proximity Reader', 'Reader', 5, @description, @lockId, @serialNumber); ";
                                AddSqlParameter(command, "@description", lockDescription);
                                AddSqlParameter(command, "@lockId", lockUniqId);
                                AddSqlParameter(command, "@serialNumber", serialNumber);
                                // Reader R1 carries the lock id in alarm_mm and the serial number
                                // in ack_mm, the columns that PopulateInitialControllers and
                                // lockswap read back.
                                command.ExecuteNonQuery();
                                command.Parameters.Clear();
                                
                                // One state row each for the sub-controller, door, reader and
                                // points P1 to P4, all starting at 0. P1 to P4 are the addresses
                                // UpdateStatus writes below.
                                tincans.AppendLine($"INSERT INTO states (address,state, last_updated) VALUES");
                                tincans.AppendLine($"('{lockUnid}','0','{UConstants.SqlMinDateTime}'),");
                                tincans.AppendLine($"('{lockUnid}.D1','0','{UConstants.SqlMinDateTime}'),");
                                tincans.AppendLine($"('{lockUnid}.P1','0','{UConstants.SqlMinDateTime}'),");
                                tincans.AppendLine($"('{lockUnid}.P2','0','{UConstants.SqlMinDateTime}'),");
                                tincans.AppendLine($"('{lockUnid}.P3','0','{UConstants.SqlMinDateTime}'),");
                                tincans.AppendLine($"('{lockUnid}.P4','0','{UConstants.SqlMinDateTime}'),");
                                tincans.AppendLine($"('{lockUnid}.R1','0','{UConstants.SqlMinDateTime}');");
                                command.CommandText = tincans.ToString();
                                command.ExecuteNonQuery();

                                // Now we need to add the property value into the hardware properties table for the reader
                                command.CommandText = $"INSERT INTO hardware_properties (address, propname, stringval) VALUES ('{lockUnid}', 'LastReceivedEvent', '{UConstants.SqlMinDateTime}');";
                                // Gives the new lock a LastReceivedEvent row so later
                                // UpdateLockLastEventTime events have something to update.
                                command.ExecuteNonQuery();



                                // Tells the manager the new lock's sub-controller number so it
                                // matches the rows just written.
                                Manager.UpdateLockInfo(evt.ControllerID, new DSRLockInfo() { LockId = evt.DeviceUnid, SubcontrollerAddress = (uint)scCount});
                            }

                            // The description is refreshed on every SE099, for new and known locks
                            // alike.
                            command.CommandText = $"UPDATE devices SET description=@description WHERE address = '{lockUnid}.R1'";
                            AddSqlParameter(command, "@description", lockDescription);
                            command.ExecuteNonQuery();
                            command.Parameters.Clear();


                            int tValue = 0;
                            // Sync text maps to P1. Any value other than the three listed gives
                            // UNKNOWN.
                            switch (syncStatus)
                            {
                                case "out_of_sync":
                                    tValue = (int)KeypadStatus.OUT_OF_SYNC;
                                    break;
                                case "pending":
                                    tValue = (int)KeypadStatus.PENDING;
                                    break;
                                case "synchronized":
                                    tValue = (int)KeypadStatus.SYNCED;
                                    break;
                                default:
                                    tValue = (int)KeypadStatus.UNKNOWN;
                                    break;

                            }
                            UpdateStatus($"{lockUnid}.P1", "UPDATE", evt.EventTime, (uint)tValue);
                            // P2 is online only for the text "true" or "confirmed".
                            tValue = (confirmStatus.Equals("true") || confirmStatus.Equals("confirmed")) ? (int)KeypadStatus.ONLINE : (int)KeypadStatus.OFFLINE;
                            UpdateStatus($"{lockUnid}.P2", "UPDATE", evt.EventTime, (uint)tValue);
                            // P3 is online only for the exact lowercase "poe", unlike the
                            // case-insensitive test in DO999.
                            tValue = lockType.Equals("poe") ? (int)KeypadStatus.ONLINE : (int)KeypadStatus.OFFLINE;
                            UpdateStatus($"{lockUnid}.P3", "UPDATE", evt.EventTime, (uint)tValue);
                            if (!string.IsNullOrEmpty(batteryLevel))
                            {
                                // The battery text is parsed as a float and cut to a whole number
                                // by the cast, so "87.6" gives 87. Unparsable text throws and is
                                // logged by the outer catch.
                                float battery = float.Parse(batteryLevel);
                                UpdateStatus($"{lockUnid}.P4", "UPDATE", evt.EventTime, (uint)battery);
                            }
                            break;
                        case "RI002":
                            {
                                string RI002Unid = $"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}.D1";
                                // Door D1 of the sub-controller is set to state 1 with the event
                                // time as last_updated, and the event goes no further.
                                command.CommandText = "UPDATE STATES set STATE = '1', last_updated='" + evt.EventTime.ToString("yyyy-MM-dd HH:mm:ss") + "' WHERE ADDRESS = '" + RI002Unid + "'";
                                command.ExecuteNonQuery();
                                continueProcessing = false;
                                break;
                            }

                        // The other door events only reset the state of the door
                        case "RI001":
                        case "RI003":
                        case "RI004":
                        case "RI005":
                        case "RI006":
                        case "RI007":
                        case "RI008":
                        case "RI009":
                        case "RI010":
                        case "RI011":
                        case "RI012":
                        case "RI013":
                        case "RI014":
                            {
                                string RI001Unid = $"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}.D1";
                                // Each of these codes sets door D1 back to state 0 and stops the
                                // event from going on.
                                command.CommandText = "UPDATE STATES set STATE = '0', last_updated='" + evt.EventTime.ToString("yyyy-MM-dd HH:mm:ss") + "'  WHERE ADDRESS = '" + RI001Unid + "'";
                                command.ExecuteNonQuery();
                                continueProcessing = false;
                                break;
                            }
                        case "UpdateLockLastEventTime":
                            string subAddress = $"{DriverId}.{evt.ControllerID}.{evt.SubControllerID}";
                            // Stores the event time as the lock's LastReceivedEvent in the same
                            // format PopulateInitialControllers parses. The event then continues.
                            command.CommandText = $"UPDATE hardware_properties SET stringval='{evt.EventTime.ToString(UConstants.DATE_FORMAT_STRING)}' WHERE propname='LastReceivedEvent' AND Address = '{subAddress}'";
                            command.ExecuteNonQuery();
                            continueProcessing = true;
                            break;
                        default:
                            // Any other code is passed to the base class, which decides whether it
                            // continues.
                            continueProcessing = base.ExeucteSpecialEventProcessing(evt);
                            break;
                    }
                }  
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            return continueProcessing;
        }

        /// <summary>
        /// Adds a string parameter to the command.  A null value is stored as an empty string.
        /// </summary>
        /// <param name="command">The command to add the parameter to</param>
        /// <param name="name">The parameter name</param>
        /// <param name="value">The parameter value</param>
        private static void AddSqlParameter(DbCommand command, string name, string value)
        {
            // Created through the command so the parameter type fits the command's own database
            // provider.
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? string.Empty;
            command.Parameters.Add(parameter);
        }

        /// <summary>
        /// Loads the Card Format Data from the XML file.
        /// </summary>
        /// <param name="fileName">The file name of the Card Formats XML File</param>
        protected void LoadCardFormats(string fileName)
        {
            // A missing file does nothing and logs nothing.
            if (File.Exists(fileName))
            {
                try
                {
                    XDocument doc = XDocument.Load(fileName);
                    // Collects CardFormat elements at any depth of the document.
                    List<XElement> cardFormats = doc.Descendants("CardFormat").ToList();
                    foreach (XElement element in cardFormats)
                    {
                        // Each numeric child may be missing or empty, which gives 0, or a UInt16.
                        // The flags accept "true" or "false" in any case, and IsDefault comes from
                        // the IsPrimary element. A bad value stops the rest of the file, but
                        // formats already added stay in the list.
                        CardFormat cFormat = new CardFormat()
                        {
                            Name = element.Element("Name") != null ? element.Element("Name").Value : String.Empty,
                            NumBits = element.Element("NumBits") != null && !String.IsNullOrEmpty(element.Element("NumBits").Value) ? UInt16.Parse(element.Element("NumBits").Value) : (ushort)0,
                            FacilityCodeBits = element.Element("FacilityCodeBits") != null && !String.IsNullOrEmpty(element.Element("FacilityCodeBits").Value) ? UInt16.Parse(element.Element("FacilityCodeBits").Value) : (ushort)0,
                            FacilityCodeOffset = element.Element("FacilityCodeOffset") != null && !String.IsNullOrEmpty(element.Element("FacilityCodeOffset").Value) ? UInt16.Parse(element.Element("FacilityCodeOffset").Value) : (ushort)0,
                            CardNumberBits = element.Element("CardNumberBits") != null && !String.IsNullOrEmpty(element.Element("CardNumberBits").Value) ? UInt16.Parse(element.Element("CardNumberBits").Value) : (ushort)0,
                            CardNumberOffset = element.Element("CardNumberOffset") != null && !String.IsNullOrEmpty(element.Element("CardNumberOffset").Value) ? UInt16.Parse(element.Element("CardNumberOffset").Value) : (ushort)0,
                            EvenParityBits = element.Element("EvenParityBits") != null && !String.IsNullOrEmpty(element.Element("EvenParityBits").Value) ? UInt16.Parse(element.Element("EvenParityBits").Value) : (ushort)0,
                            EvenParityOffset = element.Element("EvenParityOffset") != null && !String.IsNullOrEmpty(element.Element("EvenParityOffset").Value) ? UInt16.Parse(element.Element("EvenParityOffset").Value) : (ushort)0,
                            OddParityBits = element.Element("OddParityBits") != null && !String.IsNullOrEmpty(element.Element("OddParityBits").Value) ? UInt16.Parse(element.Element("OddParityBits").Value) : (ushort)0,
                            OddParityOffset = element.Element("OddParityOffset") != null && !String.IsNullOrEmpty(element.Element("OddParityOffset").Value) ? UInt16.Parse(element.Element("OddParityOffset").Value) : (ushort)0,
                            HasSentinelBit = element.Element("HasSentinelBit") != null && !String.IsNullOrEmpty(element.Element("HasSentinelBit").Value) ? Boolean.Parse(element.Element("HasSentinelBit").Value) : false,
                            IsDefault = element.Element("IsPrimary") != null && !String.IsNullOrEmpty(element.Element("IsPrimary").Value) ? Boolean.Parse(element.Element("IsPrimary").Value) : false
                        };
                        AssaCardFormats.Add(cFormat);
                    }
                }
                catch(Exception ex)
                {
                    Logger.Error("Could not parse the XML in : " + fileName);
                    // The file name is logged first so the exception that follows can be tied to
                    // the file.
                    Logger.Error(ex);
                }
            }
        }

        /// <summary>
        /// Loads any special configuration values in the dsr2000.ini file that are not the standard to DalleMex
        /// </summary>
        protected void LoadIniSettings()
        {
            // Read with "AlwaysDecode" and "DSRManager". A missing, empty or non-boolean value
            // leaves the flag false.
            string externalCommand = DsrIni.Read("AlwaysDecode", "DSRManager");
            Boolean alwaysDecode = false;

            if (!string.IsNullOrEmpty(externalCommand))
            {
                Boolean.TryParse(externalCommand, out alwaysDecode);
            }
            // Written to the static property, so the value applies to every driver instance.
            AlwaysDecodeCard = alwaysDecode;
        }
        #endregion
    } // End Class
} // End Namespace
