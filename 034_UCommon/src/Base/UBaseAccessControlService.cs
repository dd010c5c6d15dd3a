/*
 * Base service for access control drivers. It turns batches of text command lines into controller
 * downloads and immediate actions, and turns controller events into recorded events with
 * descriptions. ExecuteCommand parses each line and sends live actions straight to the abstract
 * Process* and Execute* members. It collects configuration records in local lists and, after the
 * loop, hands them to IAccessControlService. ProcessSingleEvent fills in each event's source,
 * region, description and cardholder from the database, then records it and runs triggers. The
 * constructor reads the licence and the driver row, and StartDriver checks the door licence before
 * the manager and command watcher start.
 */
using IS2000;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Reflection;
using System.Text;
using System.Threading;
using UCommon.AccessControl;
using UCommon.Interfaces;

namespace UCommon.Base
{
    /// <summary>
    /// Derived drivers supply the hardware side through the abstract members below. This class owns
    /// command parsing, event enrichment, door-licence counting and default logging setup. The
    /// database methods shown here open a DbFactory connection for each operation and dispose it
    /// afterwards.
    /// </summary>
    public abstract class UBaseAccessControlService : UBaseService
    {
        /// <summary>
        /// Called from ExecuteCommand for a SetReaderMode line. The mode is the raw number from the
        /// fourth token, and the door id is the third token, or empty when the line has only two
        /// tokens.
        /// </summary>
        protected abstract void ExecuteReaderCommand(uint controllerID, string doorID, int mode);
        /// <summary>
        /// Called for a SetIOBrdControllerOutput line. The door id is the line's third token, or
        /// empty when the line is shorter.
        /// </summary>
        protected abstract void MomentaryUnlock(uint controllerID, string doorID);
        /// <summary>
        /// Called for a CloseReader line after its mode number 1 to 4 is mapped to Off, On,
        /// Momentary or Repeating; any other number arrives as RelayMode.Unknown. ExecuteCommand
        /// always passes the pulse duration from the line, so the default of 1 applies only to
        /// other callers.
        /// </summary>
        protected abstract void ExecuteControlPointCommand(uint controllerID, uint subControllerID, string deviceAddress, RelayMode mode, int pulseDuration = 1);
        /// <summary>
        /// Called by StartDriver only after the licence check passes and any manager has started.
        /// It runs before the command folder path is set and the watcher begins.
        /// </summary>
        protected abstract void PopulateInitialControllers();
        /// <summary>
        /// Called at the end of the constructor's try block, after the Drivers row is read. Because
        /// the base constructor calls it, a derived override runs before the derived constructor
        /// body, so fields assigned in that body are not set yet; field initializers are.
        /// </summary>
        protected abstract void LoadAdditionalSettings();

        /// <summary>
        /// Called for an UpgradeFirmwarePackage line with the controller, the subcontroller and the
        /// file name token exactly as they appear on the line.
        /// </summary>
        protected abstract void ProcessUpgradeFirmware(uint controllerID, uint subcontrollerID, string filePath);
        /// <summary>
        /// Both ResetControllerDefaults and ResetHardware lines end here, with the controller id
        /// taken from the second token in both cases.
        /// </summary>
        protected abstract void ProcessResetController(uint controllerId);
        /// <summary>
        /// Called for a ResetController line. This is separate from ProcessResetController, which
        /// the two reset-default commands use.
        /// </summary>
        protected abstract void ProcessRebootController(uint controllerId);
        /// <summary>
        /// Called for an ExecuteMacro line, with the macro id from the third token and the
        /// controller from the second.
        /// </summary>
        protected abstract void ProcessExecuteMacro(uint controllerId, int macroId);
        /// <summary>
        /// Receives the schedule command cast straight from the fourth token's number. In
        /// ExecuteCommand a parse failure here is caught and logged as a warning, so the rest of
        /// the batch goes on.
        /// </summary>
        protected abstract void ProcessTimeScheduleCommand(uint controllerId, uint timeScheduleId, Enum.ScheduleCommand sCommand);
        /// <summary>
        /// Called for an IS2000TimeSync line. This class always passes hasDST as true. useNtp is
        /// true exactly when the list holds at least one non-empty NTP server setting.
        /// </summary>
        protected abstract void ProcessSetControllerTime(uint controllerID, bool hasDST, bool useNtp, List<string> ntpServer);
        /// <summary>
        /// mask is true when the line's fourth token is greater than zero, and false for zero or a
        /// negative value.
        /// </summary>
        protected abstract void ProcessMaskInput(uint controllerId, int inputId, bool mask);
        /// <summary>
        /// Shared by door-contact and strike masking. Contact lines pass MaskDoorForced or
        /// UnmaskDoorForced, strike lines pass StrikeMasked or StrikeNormal, and in both cases the
        /// choice depends on whether the fourth token is positive.
        /// </summary>
        protected abstract void ProcessMaskContact(uint controllerId, ushort inputId, Enum.DoorMaskType mask);

        protected abstract void SetDriverProperties();

        /// <summary>
        /// Maps the indices 0 to 56 to Windows-style time zone id strings. It is an instance field,
        /// so each service holds its own mutable copy.
        /// </summary>
        protected Dictionary<int, string> TimezoneDictionary = new Dictionary<int, string>()
        {
            {0, "UTC-11"},
            {1, "Hawaiian Standard Time"},
            {2, "Alaskan Standard Time"},
            {3, "Pacific Standard Time"},
            {4, "Mountain Standard Time"},
            {5, "Central Standard Time"},
            {6, "Central Standard Time (Mexico)"},
            {7, "SA Pacific Standard Time"},
            {8, "Eastern Standard Time"},
            {9, "Venezuela Standard Time"},
            {10, "Paraguay Standard Time"},
            {11, "Pacific SA Standard Time"},
            {12, "Atlantic Standard Time"},
            {13, "SA Western Standard Time"},
            {14, "Newfoundland Standard Time"},
            {15, "E. South America Standard Time"},
            {16, "UTC-02"},
            {17, "Azores Standard Time"},
            {18, "Cape Verde Standard Time"},
            {19, "GMT Standard Time"},
            {20, "W. Europe Standard Time"},
            {21, "Central European Standard Time"},
            {22, "GTB Standard Time"},
            {23, "Turkey Standard Time"},
            {24, "FLE Standard Time"},
            {25, "Egypt Standard Time"},
            {26, "Israel Standard Time"},
            {27, "South Africa Standard Time"},
            {28, "Middle East Standard Time"},
            {29, "Syria Standard Time"},
            {30, "Russian Standard Time"},
            {31, "Arab Standard Time"},
            {32, "Arabic Standard Time"},
            {33, "Iran Standard Time"},
            {34, "Arabian Standard Time"},
            {35, "Afghanistan Standard Time"},
            {36, "Pakistan Standard Time"},
            {37, "West Asia Standard Time"},
            {38, "India Standard Time"},
            {39, "Nepal Standard Time"},
            {40, "N. Central Asia Standard Time"},
            {41, "Myanmar Standard Time"},
            {42, "SE Asia Standard Time"},
            {43, "China Standard Time"},
            {44, "W. Australia Standard Time"},
            {45, "Tokyo Standard Time"},
            {46, "Korea Standard Time"},
            {47, "AUS Central Standard Time"},
            {48, "Cen. Australia Standard Time"},
            {49, "AUS Eastern Standard Time"},
            {50, "Central Pacific Standard Time"},
            {51, "New Zealand Standard Time"},
            {52, "Fiji Standard Time"},
            {53, "Russia Time Zone 11"},
            {54, "UTC+12"},
            {55, "Samoa Standard Time"},
            {56, "Tonga Standard Time"}
        };

        /// <summary>
        /// Reads the licence, makes sure logging is configured, clears log files and loads this
        /// host's Drivers row, then calls LoadAdditionalSettings. Everything runs inside one try
        /// block. Any failure is only logged, and the object is still built with whatever values
        /// were set before the failure.
        /// </summary>
        public UBaseAccessControlService(int driverNumber, string driverName) : base(driverNumber, driverName)
        {
            try
            {
                // Read_RKSN returns a colon-separated string. The part before the first colon
                // becomes RegCode, and the second part, when present, becomes the licensed door
                // count. For example, parts A and 64 give RegCode A and 64 doors; with no colon
                // the count falls back to 2048.
                String[] regCode = _functions.Read_RKSN().Split(':');
                RegCode = regCode[0];
                // LicensedDoorCount is static, so the last service constructed sets it for every
                // service in the process. A non-numeric second part throws into the catch and
                // leaves the count at its earlier value.
                LicensedDoorCount = regCode.Length >= 2 ? Convert.ToInt32(regCode[1]) : 2048;

                // CheckAppConfig runs before the log files are cleared and before any database
                // work, so a default NLog configuration exists when the later steps log.
                CheckAppConfig();
                ClearLogFiles();
                //Get Driver Info
                using (DbConnection conn = DbFactory.CreateConnection())
                {
                    using (DbCommand dbCmd = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter dbAdap = DbFactory.CreateDataAdapter())
                        {
                            conn.ConnectionString = DBConnString;
                            dbCmd.Connection = conn;
                            conn.Open();

                            // SetAppRole is applied right after the connection opens and before
                            // any query. Every database method in this class follows this same
                            // order.
                            SetAppRole(dbCmd);
                            // The host name is bound as a parameter, while the driver number is
                            // placed into the SQL text. A null host name becomes an empty string,
                            // so the parameter always has a value.
                            dbCmd.CommandText =
                                $"select * from Drivers where Computer_Name=@computerName AND Driver_Type='{DriverNumber}'";
                            DbParameter hostParam = dbCmd.CreateParameter();
                            hostParam.ParameterName = "@computerName";
                            hostParam.Value = (object)UConstants.HostName ?? string.Empty;
                            dbCmd.Parameters.Add(hostParam);

                            // SingleRow asks the provider for the first matching row only. If
                            // several Drivers rows match this host and type, the others are
                            // ignored.
                            DbDataReader rdr = dbCmd.ExecuteReader(CommandBehavior.SingleRow);

                            if (rdr.Read())
                            {
                                // DriverId get
                                object driverId = rdr["Driver_Id"] == DBNull.Value ? null : rdr["Driver_Id"];
                                // A NULL Driver_Id becomes null, which Convert.ToInt32 turns into
                                // 0.
                                DriverId = Convert.ToInt32(driverId);

                                // Max Time schedule get
                                object maxTimeSchedules = rdr["Max_Time_Schedules"] == DBNull.Value ? null : rdr["Max_Time_Schedules"];
                                // MAX_TIMESCHEDULE and MAX_HOLIDAY are static. When their column
                                // is NULL they keep their current value, which is 255 unless
                                // something changed it.
                                if (maxTimeSchedules != null)
                                    MAX_TIMESCHEDULE = Convert.ToInt32(maxTimeSchedules);

                                // Max Holiday Get
                                object maxHoliday = rdr["Max_Holidays"] == DBNull.Value ? null : rdr["Max_Holidays"];
                                if (maxHoliday != null)
                                    MAX_HOLIDAY = Convert.ToInt32(maxHoliday);

                                // A stored Max_Time_Schedules of 0 is replaced by 100, so a zero
                                // limit never survives construction.
                                if (MAX_TIMESCHEDULE == 0)
                                    MAX_TIMESCHEDULE = 100;
                            }
                            else
                            {
                                // With no matching row, DriverId and the limits are not assigned
                                // here, and construction still goes on to LoadAdditionalSettings.
                                Logger.Error(string.Format("Could not find the Driver in the Drivers [{0}] table", DriverNumber));
                            }
                            // The reader is closed explicitly; the using blocks then dispose the
                            // adapter, the command and the connection in reverse order.
                            rdr.Close();
                        }
                    }
                }

                // IDriver Specific Driver Settings
                LoadAdditionalSettings();
            }
            catch (Exception x)
            {
                // A failure such as a bad licence string or a database that cannot be opened is
                // only logged. LoadAdditionalSettings is skipped if the failure happened before
                // it.
                Logger.Error(x);
            }
        }

        /// <summary>
        /// Runs the database-defined actions of a macro when a controller reports an MC event. Rows
        /// in macros are matched on the controller address 'DriverId.ControllerID' and on the
        /// event's DeviceID as the macro id. Each row's command column chooses the action and its
        /// message column supplies the argument. macroName, the description ProcessSingleEvent
        /// found, becomes the e-mail subject and body.
        /// </summary>
        protected void ProcessMacroEvent(UEventArgs msg, string macroName)
        {
            try
            {
                using (DbConnection conn = DbFactory.CreateConnection())
                {
                    using (DbCommand dbCmd = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter dbAdap = DbFactory.CreateDataAdapter())
                        {
                            conn.ConnectionString = DBConnString;
                            dbCmd.Connection = conn;
                            conn.Open();

                            SetAppRole(dbCmd);
                            dbAdap.SelectCommand = dbCmd;

                            // For example, DriverId 3 and controller 7 give '3.7', the same
                            // address form used in the regions, controllers and triggers lookups.
                            String ctrlId = $"{DriverId}.{msg.ControllerID}";

                            // Get List of Actions to Be executed for the source Macro
                            dbCmd.CommandText = string.Format("SELECT * FROM macros WHERE controller_address='{0}' AND macro_id = {1}", ctrlId, msg.DeviceID);
                            DataTable rdr = new DataTable();
                            dbAdap.Fill(rdr);
                            // Each row has its own try block, so a failing action is logged and
                            // the remaining rows still run. Command values other than the two
                            // handled below do nothing.
                            foreach (DataRow rw in rdr.Rows)
                            {
                                try
                                {
                                    int cmd = Convert.ToInt32(rw["command"]);
                                    switch (cmd)
                                    {
                                        case (int)MacroActionType.ExeucteDOSCommandFile:
                                            string dosFilename = Convert.ToString(rw["message"]);
                                            // The file name from the message column is resolved
                                            // under RemotePath. The copy goes into this driver's
                                            // Commands folder under a new GUID name ending in
                                            // .cm0, so repeated runs of the same macro never
                                            // collide.
                                            string dosSource = $"{UConstants.RemotePath}\\{dosFilename}";
                                            string dosDestination = $"{UConstants.RemotePath}\\Drivers\\{DriverId}\\Commands\\{Guid.NewGuid().ToString()}.cm0";

                                            // The file is copied only when its resolved path stays
                                            // inside RemotePath and it exists. A path that leaves
                                            // RemotePath, for example through '..' segments, is
                                            // logged as a warning. A missing file inside
                                            // RemotePath is skipped without a log entry.
                                            if (IsInsideFolder($"{UConstants.RemotePath}\\", dosSource) && File.Exists(dosSource))
                                            {
                                                File.Copy(dosSource, dosDestination);
                                            }
                                            else if (!IsInsideFolder($"{UConstants.RemotePath}\\", dosSource))
                                            {
                                                Logger.Warn("Macro command file {0} is outside {1}", dosFilename, UConstants.RemotePath);
                                            }
                                            break;
                                        case (int)MacroActionType.SendEmail:
                                            // Builds a small [OS] section with Command=EMail and
                                            // To, Subject and Body keys. The recipient is the
                                            // row's Message column, and both subject and body
                                            // carry the macro description.
                                            StringBuilder builder = new StringBuilder();
                                            // Populate Email Data
                                            string data = string.Format("To={0}\n", Convert.ToString(rw["Message"]));
                                            string subject = string.Format("Subject={0}\n", macroName);
                                            string body = string.Format("Body= Executed Macro \"{0}\"", macroName);

                                            builder.Append("[OS]\n");
                                            builder.Append("Command=EMail\n");
                                            builder.Append(data);
                                            builder.Append(subject);
                                            builder.Append(body);

                                            // The request file is named after the machine plus a
                                            // timestamp with milliseconds, uses the extension .IS2
                                            // and is written straight into RemotePath.
                                            string filename = string.Format("{0}_email{1}.IS2", Environment.MachineName, DateTime.Now.ToString("yyyyMMHHmmssfff"));
                                            File.WriteAllText(string.Format("{0}\\{1}", UConstants.RemotePath, filename), builder.ToString());
                                            // IS2_Shell.exe from RemotePath is started hidden,
                                            // with the file name as its argument, only when a
                                            // process named IS2_Shell is already running.
                                            // Otherwise the request file stays in RemotePath and
                                            // no process is started.
                                            if (Process.GetProcessesByName("IS2_Shell").Length > 0)
                                            {
                                                Process proc = new Process();
                                                ProcessStartInfo procStart = new ProcessStartInfo();
                                                procStart.WindowStyle = ProcessWindowStyle.Hidden;
                                                procStart.FileName = string.Format("{0}\\IS2_Shell.exe", UConstants.RemotePath);
                                                procStart.Arguments = filename;
                                                procStart.UseShellExecute = true;
                                                proc.StartInfo = procStart;
                                                proc.Start();
                                            }

                                            break;

                                    }
                                }
                                catch (Exception x)
                                {
                                    Logger.Error(x);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception x)
            {
                // Failures before the row loop, such as opening the connection or filling the
                // table, end the whole macro run after being logged.
                Logger.Error(x);
            }
        }

        /// <summary>
        /// Reports whether candidate resolves to a path under baseFolder. Both paths go through
        /// Path.GetFullPath, so relative parts and '..' are resolved before the comparison. The
        /// root gets a trailing separator so a sibling folder whose name merely starts the same way
        /// does not count as inside. The prefix test ignores case. For example, base C:\R with
        /// candidate C:\R\..\x.bat resolve to C:\R\ and C:\x.bat, so the result is false.
        /// </summary>
        private static bool IsInsideFolder(string baseFolder, string candidate)
        {
            string root = Path.GetFullPath(baseFolder);
            if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()))
                root += Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(candidate);
            return full.StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Turns one split card-format line into a CardFormat from fixed token positions. Token 3
        /// is the id, 4 the facility code and 8 the total bit count. Tokens 9 to 16 are the bit
        /// counts and offsets for even parity, odd parity, facility code and card number. It
        /// returns null when a token is missing or not an integer, or when the card number bit
        /// count is 0, and ExecuteCommand then skips the line.
        /// </summary>
        protected CardFormat ProcessSingleCardFormat(string[] data)
        {
            // Process Card Format
            CardFormat cf = new CardFormat();
            try
            {
                cf.ID = int.Parse(data[3]);
                cf.FacilityCode = int.Parse(data[4]);
                cf.NumBits = int.Parse(data[8]);
                cf.EvenParityBits = int.Parse(data[9]);
                cf.EvenParityOffset = int.Parse(data[10]);
                cf.OddParityBits = int.Parse(data[11]);
                cf.OddParityOffset = int.Parse(data[12]);
                cf.FacilityCodeBits = int.Parse(data[13]);
                cf.FacilityCodeOffset = int.Parse(data[14]);
                cf.CardNumberBits = int.Parse(data[15]);
                cf.CardNumberOffset = int.Parse(data[16]);
            }
            catch (Exception x)
            {
                Logger.Error(x);
                Logger.Error("Failed to parse time schedule from Command File : {0}", string.Join(" ", data));
                cf = null;
            }

            if (cf == null || cf.CardNumberBits == 0)
                return null;

            return cf;
        }

        /// <summary>
        /// Builds a TimeSchedule from a space-split line. Token 3 is the schedule id and token 5
        /// the number of intervals. Each interval then takes three tokens from position 6 on: day
        /// flags, start and stop in minutes after midnight. With 2 intervals, tokens 6 to 8 make
        /// interval 1 and tokens 9 to 11 interval 2. A token that is not an integer makes the
        /// result null, and ExecuteCommand skips the line.
        /// </summary>
        protected virtual TimeSchedule ProcessSingleTimeschedule(string[] data)
        {
            // Process Timeschedule
            TimeSchedule ts = new TimeSchedule();
            try
            {
                int intervals = int.Parse(data[5]);
                ts.ScheduleID = int.Parse(data[3]);

                for (int j = 0; j < intervals; j++)
                {
                    // Interval j reads up to data[8 + 3j], so the line must hold at least 9 + 3j
                    // tokens. A shorter line stops the loop and keeps the intervals already
                    // parsed, instead of failing the whole schedule.
                    if (data.Length < 9 + (j * 3))
                        break;

                    int intervalFlags = int.Parse(data[6 + (j * 3)]);
                    int startTime = int.Parse(data[7 + (j * 3)]);
                    int stopTime = int.Parse(data[8 + (j * 3)]);
                    // The one flag value from the line drives both the weekday and the holiday
                    // group fields, through IntervalDateEnum.
                    IntervalDateEnum dayFlags = (IntervalDateEnum)intervalFlags;

                    TimeInterval interval = new TimeInterval();

                    // Interval ids are 1-based in order of appearance. An interval keeps its
                    // number even when an earlier one was dropped as invalid, so ids can have
                    // gaps.
                    interval.IntervalID = j + 1;
                    // Minutes after midnight become an HHMM number. For 510: 510 / 60 = 8, times
                    // 100 is 800, plus 510 % 60 = 30 gives 830. A stop of 1439 gives 2359.
                    interval.StartTime = (startTime / 60 * 100) + (startTime % 60);
                    interval.StopTime = (stopTime / 60 * 100) + (stopTime % 60);
                    interval.Monday = dayFlags.HasFlag(IntervalDateEnum.Monday);
                    interval.Tuesday = dayFlags.HasFlag(IntervalDateEnum.Tuesday);
                    interval.Wedensday = dayFlags.HasFlag(IntervalDateEnum.Wedensday);
                    interval.Thursday = dayFlags.HasFlag(IntervalDateEnum.Thursday);
                    interval.Friday = dayFlags.HasFlag(IntervalDateEnum.Friday);
                    interval.Saturday = dayFlags.HasFlag(IntervalDateEnum.Saturday);
                    interval.Sunday = dayFlags.HasFlag(IntervalDateEnum.Sunday);
                    interval.Holiday1 = dayFlags.HasFlag(IntervalDateEnum.Holiday1);
                    interval.Holiday2 = dayFlags.HasFlag(IntervalDateEnum.Holiday2);
                    interval.Holiday3 = dayFlags.HasFlag(IntervalDateEnum.Holiday3);
                    interval.Holiday4 = dayFlags.HasFlag(IntervalDateEnum.Holiday4);
                    interval.Holiday5 = dayFlags.HasFlag(IntervalDateEnum.Holiday5);
                    interval.Holiday6 = dayFlags.HasFlag(IntervalDateEnum.Holiday6);
                    interval.Holiday7 = dayFlags.HasFlag(IntervalDateEnum.Holiday7);
                    interval.Holiday8 = dayFlags.HasFlag(IntervalDateEnum.Holiday8);

                    // Intervals that fail IsValidInterval are left out, so a schedule can end up
                    // with fewer intervals than declared, or with none.
                    if (interval.IsValidInterval())
                        ts.Intervals.Add(interval);
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
                Logger.Error("Failed to parse time schedule from Command : {0}", string.Join(" ", data));
                ts = null;
            }

            return ts;
        }

        /// <summary>
        /// Reads an access level line. Token 3 is the level id, and every token from position 4 on
        /// is one door slot: its position minus 4 becomes the door id string and its value the time
        /// schedule. A zero value means no access through that slot and is left out. For example,
        /// tokens 3 to 7 reading '7 5 0 3 0' give level 7 with (5, '0') and (3, '2'). The result is
        /// null if any token is not a valid ushort.
        /// </summary>
        protected virtual AccessLevel ProcessSingleACL(string[] data)
        {
            // Process ACL
            AccessLevel acl = new AccessLevel();
            try
            {
                acl.AccessLevelID = ushort.Parse(data[3]);

                for (int i = 4; i < data.Length; i++)
                {
                    string strDevId = (i - 4).ToString();
                    ushort strDat = ushort.Parse(data[i]);

                    if (strDat != 0)
                        acl.TimeAndDoors.Add(new KeyValuePair<ushort, string>(strDat, strDevId));
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
                Logger.Error("Failed to parse access level from Command File : {0}", string.Join(" ", data));
                acl = null;
            }
            return acl;
        }

        /// <summary>
        /// Builds a Holiday from tokens 4 to 6 (year, month, day), token 7 (extra days) and token 8
        /// (holiday group flags). It returns null when the date is not a real calendar date or when
        /// any token fails to parse.
        /// </summary>
        protected Holiday ProcessSingleHoliday(string[] data)
        {
            // Process Holiday
            Holiday holiday = null;
            try
            {
                int intervalFlags = int.Parse(data[8]);
                int year = int.Parse(data[4]);
                int mon = int.Parse(data[5]);
                int day = int.Parse(data[6]);
                int offset = int.Parse(data[7]);
                // The group flags are shifted eight bits left before they are tested against the
                // Holiday1 to Holiday8 members of IntervalDateEnum, the same enum time intervals
                // use for weekdays.
                IntervalDateEnum dayFlags = (IntervalDateEnum)(intervalFlags << 8);

                DateTime td;
                // TryParseExact with the invariant culture rejects impossible dates such as month
                // 13 or day 30 of February. It then leaves holiday null without logging anything.
                if (DateTime.TryParseExact(string.Format("{0}-{1}-{2} 00:00:00", mon, day, year), "M-d-yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out td))
                {
                    holiday = new Holiday();
                    holiday.StartDate = td;
                    // The holiday ends at 23:59:59 on its start day plus offset days. Month 12,
                    // day 24 and offset 1 start at midnight on the 24th and stop at 23:59:59 on
                    // the 25th; offset 0 covers the single day.
                    holiday.StopDate = new DateTime(year, mon, day, 23, 59, 59).AddDays(offset);
                    holiday.HolidayGroup1 = dayFlags.HasFlag(IntervalDateEnum.Holiday1);
                    holiday.HolidayGroup2 = dayFlags.HasFlag(IntervalDateEnum.Holiday2);
                    holiday.HolidayGroup3 = dayFlags.HasFlag(IntervalDateEnum.Holiday3);
                    holiday.HolidayGroup4 = dayFlags.HasFlag(IntervalDateEnum.Holiday4);
                    holiday.HolidayGroup5 = dayFlags.HasFlag(IntervalDateEnum.Holiday5);
                    holiday.HolidayGroup6 = dayFlags.HasFlag(IntervalDateEnum.Holiday6);
                    holiday.HolidayGroup7 = dayFlags.HasFlag(IntervalDateEnum.Holiday7);
                    holiday.HolidayGroup8 = dayFlags.HasFlag(IntervalDateEnum.Holiday8);
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
                Logger.Error("Failed to parse holiday from Command File : {0}", string.Join(" ", data));
                holiday = null;
            }
            return holiday;
        }

        /// <summary>
        /// Builds a Personnel from a user download line and fills in details from the credentials
        /// and personnel tables. Token 1 is parsed outside the try block, so a bad user id throws
        /// to ExecuteCommand and ends the whole batch. Any later failure is only logged, and the
        /// partly filled Personnel is still returned.
        /// </summary>
        protected virtual Personnel ProcessSingleUser(string[] data)
        {
            Personnel p = new Personnel();
            int userID = int.Parse(data[1]);
            // UserEnabled starts true and only changes when a database row is found and its
            // user_flag is read.
            p.UserEnabled = true;

            try
            {
                // Add Card Number
                AccessCredential cred = new AccessCredential();
                // Token 4 is the card number, parsed as a BigInteger so numbers wider than 64 bits
                // are accepted. When it is not a number, the user comes back with no credential,
                // no access levels and no database fields, and a warning names token 1.
                if (BigInteger.TryParse(data[4], out BigInteger cardNum))
                {
                    // Token 3 holds the credential bit flags decoded below. Each flag is read by
                    // masking its own bit, so any combination can be set.
                    int activeFlags = int.Parse(data[3]);

                    cred.ID = userID;
                    // Flag 1 == Card Active
                    cred.CardActive = (activeFlags & 0x01) == 0x01;
                    // Flag 4 == VIP
                    cred.VIP = (activeFlags & 0x04) > 0;
                    // Flag 16 == Pin Exempt
                    cred.PINExempt = (activeFlags & 0x10) > 0;
                    // Flag 8 == ADA
                    cred.ADA = (activeFlags & 0x08) > 0;
                    // Flag 2 == Free APB
                    cred.FreeAPB = (activeFlags & 0x02) == 0x02;
                    cred.CardNumber = cardNum;
                    cred.IssueCode = uint.Parse(data[5]);
                    // Quote characters are stripped from the PIN token, and token 47 supplies the
                    // trigger code.
                    cred.PIN = data[6].Replace("\"", "");
                    cred.TriggerCode = int.Parse(data[47]);
                    p.AddCredential(cred);

                    // Tokens 39 to 42 give the anti-passback location, the use count and the
                    // activation and expiration times, which UConverter converts from epoch
                    // values.
                    cred.APBLocation = int.Parse(data[39]);
                    cred.UseCount = int.Parse(data[40]);
                    cred.ActivationDate = UConverter.EpocTimeToPanelTime(Convert.ToDouble(data[41]), true);
                    cred.ExpirationDate = UConverter.EpocTimeToPanelTime(Convert.ToDouble(data[42]), true);

                    // Add Access Levels
                    for (int i = 0; i < 32; i++)
                    {
                        ushort acl = ushort.Parse(data[7 + i]);
                        if (acl > 0)
                            p.AddAccessLevel(acl);
                    }

                    //Load the IS2_Personnel data
                    using (DbConnection conn = DbFactory.CreateConnection())
                    {
                        using (DbCommand dbCmd = DbFactory.CreateCommand())
                        {
                            using (DbDataAdapter dbAdap = DbFactory.CreateDataAdapter())
                            {
                                conn.ConnectionString = DBConnString;
                                conn.Open();
                                dbCmd.Connection = conn;

                                SetAppRole(dbCmd);

                                // Token 1 is matched against credentials.id, and the LEFT JOIN
                                // brings in the owning personnel row; only the first row is read.
                                dbCmd.CommandText =
                                    "SELECT first_name, last_name, p.id as personnelId,  p.e_mail, photo, user_flag, p.modified_date, c.facility_code, " +
                                    string.Format(" company, address1, title, mobile FROM credentials c LEFT JOIN personnel p ON c.record_id = p.id WHERE c.id ={0};", userID);
                                DbDataReader rdr = dbCmd.ExecuteReader(CommandBehavior.SingleRow);

                                if (rdr.Read())
                                {
                                    // Token 1 identifies the credential. The Personnel ID is taken
                                    // from personnel.id here, and that is the id ExecuteCommand
                                    // merges users on.
                                    int personnelId = Convert.ToInt32(rdr["personnelId"]);
                                    string firstName = Convert.ToString(rdr["first_name"]);
                                    string lastName = Convert.ToString(rdr["last_name"]);
                                    string photo = Convert.ToString(rdr["photo"]);
                                    int userFlag = Convert.ToInt32(rdr["user_flag"]);
                                    DateTime modifiedDate = Convert.ToDateTime(rdr["modified_date"]);
                                    string email = Convert.ToString(rdr["e_mail"]);
                                    // facility_code and mobile may be NULL and then fall back to
                                    // 0. The other columns are converted directly, so a NULL in
                                    // those that Convert cannot handle throws into the catch.
                                    int facilityCode = rdr["facility_code"] is DBNull ? 0 : Convert.ToInt32(rdr["facility_code"]);
                                    string company = Convert.ToString(rdr["company"]);
                                    string companyAddress = Convert.ToString(rdr["address1"]);
                                    string title = Convert.ToString(rdr["title"]);
                                    int credential = rdr["mobile"] is DBNull ? 0 : Convert.ToInt32(rdr["mobile"]);

                                    // EmailAddress is filled only when it is not already set and
                                    // the stored address is not empty.
                                    if (p.EmailAddress == null && !string.IsNullOrEmpty(email))
                                        p.EmailAddress = email;

                                    cred.FacilityCode = (uint)facilityCode;
                                    cred.CredType = credential;

                                    // Bit 0 of user_flag decides whether the user is enabled,
                                    // replacing the initial true.
                                    p.UserEnabled = (userFlag & 0x01) == 0x01;
                                    p.ID = personnelId;
                                    p.FirstName = firstName;
                                    p.LastName = lastName;
                                    p.PhotoName = photo;
                                    p.ModifiedDate = modifiedDate;
                                    p.Title = title;
                                    p.Address1 = companyAddress;
                                    p.Company = company;
                                }
                            }
                        }
                    }
                }
                else
                {
                    Logger.Warn("Personnel record had no credential in personnel download : {0}", data[1]);
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
            return p;
        }

        /// <summary>
        /// Processes one batch of command lines. Immediate actions such as reader modes, masks,
        /// macros, resets and time sync go to the abstract members as their lines are read.
        /// Configuration records are collected and sent after the loop in a fixed order: hardware,
        /// card formats, schedules, holidays, access levels, personnel, triggers and macros, then
        /// credential deletes. An exception that escapes a line ends the batch, and then none of
        /// the collected lists are sent.
        /// </summary>
        protected override void ExecuteCommand(List<String> commandData)
        {
            // Kept outside the loop so the final catch can log the line that failed.
            string currentCommand = string.Empty;
            try
            {
                // These flags are handed to the download calls. 'partial' turns the pulse check
                // off, and the ACL commands and AddAccessLevel ask for immediate resyncs.
                bool localTimeScheduleDisablePulseCheck = true;
                bool localImmediateTimeScheduleResync = false;
                bool localImmediateACLResync = false;
                bool localImmediatePersonnelResync = false;
                // controllerId is shared by every line. The first numeric line sets it, most
                // action commands overwrite it, and its value at the end of the loop is the
                // controller every collected list is downloaded to. A batch that mixes controllers
                // therefore sends all its records to the last one named.
                uint controllerId = 0;
                // Local ControllerFlag
                bool localControllerFlag = false;

                List<SubController> subControllers = new List<SubController>();
                List<CardFormat> cardFormats = new List<CardFormat>();
                List<TimeSchedule> timeSchedules = new List<TimeSchedule>();
                List<AccessLevel> accessLevels = new List<AccessLevel>();
                List<Personnel> personnel = new List<Personnel>();
                List<Holiday> holidays = new List<Holiday>();
                List<AccessPoint> accessPoints = new List<AccessPoint>();
                List<Input> inputs = new List<Input>();
                List<Output> outputs = new List<Output>();
                List<Reader> readers = new List<Reader>();
                List<Trigger> triggers = new List<Trigger>();
                List<Procedure> procedures = new List<Procedure>();
                List<int> deleteProcedures = new List<int>();
                List<Personnel> deletedPersonnelCredentials = new List<Personnel>();

                // Each line gets its own connection, command and adapter, disposed at the end of
                // that iteration. A 'continue' inside either switch below jumps straight to the
                // next line.
                foreach (string commandList in commandData)
                {
                    using (DbConnection conn = DbFactory.CreateConnection())
                    {
                        using (DbCommand dbCmd = DbFactory.CreateCommand())
                        {
                            using (var dbAdap = DbFactory.CreateDataAdapter())
                            {
                                conn.ConnectionString = DBConnString;
                                dbCmd.Connection = conn;

                                currentCommand = commandList;
                                // Lines are split into tokens with REGEX_SPLITTER. Only
                                // AddtimeSchedule splits the raw line again, on single spaces with
                                // empty entries removed.
                                string[] line = REGEX_SPLITTER.Split(commandList);

                                //Ignore tamper and power fail commands from the server
                                if (ExecuteSpecialCommandProcessing(line))
                                    continue;

                                // The command here is specific to a driver. Leave everything under the default if statement in this respect
                                if (!Int32.TryParse(line[0], out int cmd))
                                {
                                    // A non-numeric first token goes first to
                                    // ExecuteDriverCommand. If that returns true the line is
                                    // consumed; otherwise the named commands below are tried
                                    // case-insensitively, and unknown names are ignored.
                                    if (ExecuteDriverCommand(line))
                                        continue;


                                    // Other Custom Commands
                                    switch (line[0].ToLower())
                                    {
                                        // 'partial' only clears the pulse-check flag passed to
                                        // ProcessDownloadHardware after the loop.
                                        case "partial":
                                            localTimeScheduleDisablePulseCheck = false;
                                            break;
                                        // 'fullacl <controller>' rebuilds every access level for
                                        // the controller's region from the database and asks for
                                        // an immediate ACL resync.
                                        case "fullacl":
                                            conn.ConnectionString = DBConnString;
                                            dbCmd.Connection = conn;
                                            conn.Open();
                                            SetAppRole(dbCmd);
                                            localImmediateACLResync = true;

                                            uint fAclControllerId = UInt32.Parse(line[1]);
                                            controllerId = fAclControllerId;

                                            String cAddrFull = $"{DriverId}.{fAclControllerId}";
                                            dbCmd.CommandText = $"SELECT region_id from regions where address = '{cAddrFull}';";
                                            // The region is found from the controller address.
                                            // With no matching row, ExecuteScalar yields null and
                                            // Convert turns it into region 0.
                                            int regionIdFull = Convert.ToInt32(dbCmd.ExecuteScalar());

                                            // Two statements run in one command and fill two
                                            // tables. The first holds levels reached through an
                                            // access group whose device is on this controller; the
                                            // second holds levels whose own device is on it. An
                                            // address of '3.7' matches device addresses beginning
                                            // with '3.7.'.
                                            dbCmd.CommandText =
                                                "SELECT a.region_id, a.acl_id, b.acrg_id, a.time_schedule, a.device_address AS da1, b.device_address AS da2, ad.description FROM acl a left outer JOIN acrg b ON a.region_id = b.region_id AND a.acrg_id = b.acrg_id " +
                                                $"JOIN acl_descriptions ad ON a.acl_id = ad.acl_id AND a.region_id = ad.region_id WHERE a.region_id ='{regionIdFull}' AND b.device_address LIKE '{cAddrFull}.%' order by acl_id, a.acrg_id desc;" +
                                                "SELECT a.region_id, a.acl_id, b.acrg_id, a.time_schedule, a.device_address AS da1, b.device_address AS da2, ad.description FROM acl a left outer JOIN acrg b ON a.region_id = b.region_id AND a.acrg_id = b.acrg_id " +
                                                $"JOIN acl_descriptions ad ON a.acl_id = ad.acl_id AND a.region_id = ad.region_id WHERE a.region_id ='{regionIdFull}' AND a.device_address LIKE '{cAddrFull}.%' order by acl_id, a.id;";

                                            DataSet datasetFull = new DataSet();
                                            dbAdap.SelectCommand = dbCmd;
                                            dbAdap.Fill(datasetFull);

                                            // The first table, group devices, is read before the
                                            // second, so when the same level appears in both, its
                                            // description comes from the first.
                                            foreach (DataTable tblFull in datasetFull.Tables)
                                            {
                                                foreach (DataRow rowFull in tblFull.Rows)
                                                {
                                                    int aclId = Convert.ToInt32(rowFull["acl_id"]);
                                                    ushort timeSchedule = Convert.ToUInt16(rowFull["time_schedule"]);
                                                    string name = Convert.ToString(rowFull["description"]);
                                                    string da1 = rowFull["da1"] == DBNull.Value ? string.Empty : (string)rowFull["da1"];
                                                    string da2 = rowFull["da2"] == DBNull.Value ? string.Empty : (string)rowFull["da2"];

                                                    // Check if already Exists
                                                    AccessLevel al = accessLevels.FirstOrDefault(x => x.AccessLevelID == aclId);
                                                    if (al == null)
                                                    {
                                                        al = new AccessLevel()
                                                        {
                                                            AccessLevelID = aclId,
                                                            Description = name
                                                        };
                                                        accessLevels.Add(al);
                                                    }

                                                    // The ACL's own device address is used first; the
                                                    // access group's address is used only when the first
                                                    // is empty.
                                                    string doorAddress = string.IsNullOrEmpty(da1) ? da2 : da1;

                                                    // A (schedule, door) pair is added only once, even
                                                    // when both tables or several rows return it.
                                                    if (!al.TimeAndDoors.Exists(x => x.Key == timeSchedule && x.Value.Equals(doorAddress)))
                                                        al.TimeAndDoors.Add(new KeyValuePair<ushort, string>(timeSchedule, doorAddress));
                                                }
                                            }

                                            break;
                                        // 'singleacl <controller> <acl>' reloads one level,
                                        // keeping rows where either device address is on this
                                        // controller and at least one of them is set.
                                        case "singleacl":
                                            conn.ConnectionString = DBConnString;
                                            dbCmd.Connection = conn;
                                            conn.Open();
                                            SetAppRole(dbCmd);
                                            localImmediateACLResync = true;

                                            uint sAclControllerId = UInt32.Parse(line[1]);
                                            controllerId = sAclControllerId;

                                            int sAclId = Int32.Parse(line[2]);
                                            String cAddrSingle = $"{DriverId}.{sAclControllerId}";
                                            dbCmd.CommandText = $"SELECT region_id from regions where address = '{cAddrSingle}';";
                                            int regionIdSingle = Convert.ToInt32(dbCmd.ExecuteScalar());

                                            dbCmd.CommandText =
                                                "SELECT " +
                                                "a.region_id, a.acl_id, b.acrg_id, a.time_schedule, a.device_address AS da1, b.device_address AS da2, ad.description " +
                                                "FROM acl a " +
                                                "left outer JOIN acrg b ON a.region_id = b.region_id AND a.acrg_id = b.acrg_id " +
                                                "JOIN acl_descriptions ad ON a.acl_id = ad.acl_id AND a.region_id = ad.region_id " +
                                                $"WHERE a.region_id ='{regionIdSingle}' AND (a.device_address LIKE '{cAddrSingle}.%' OR b.device_address LIKE '{cAddrSingle}.%') AND (a.device_address IS NOT NULL OR b.device_address IS NOT NULL) AND a.acl_id={sAclId}";

                                            DataTable singleDataTable = new DataTable();
                                            dbAdap.SelectCommand = dbCmd;
                                            dbAdap.Fill(singleDataTable);

                                            AccessLevel singleAcl = new AccessLevel()
                                            {
                                                AccessLevelID = sAclId
                                            };

                                            // With no rows the level is never added to the list,
                                            // so nothing is downloaded for it. The description
                                            // comes from the first row.
                                            foreach (DataRow rowSingle in singleDataTable.Rows)
                                            {
                                                if (string.IsNullOrEmpty(singleAcl.Description))
                                                    singleAcl.Description = Convert.ToString(rowSingle["description"]);
                                                accessLevels.Add(singleAcl);

                                                ushort timeSchedule = Convert.ToUInt16(rowSingle["time_schedule"]);
                                                string d1 = rowSingle["da1"] == DBNull.Value ? string.Empty : (string)rowSingle["da1"];
                                                string d2 = rowSingle["da2"] == DBNull.Value ? string.Empty : (string)rowSingle["da2"];
                                                string device = string.IsNullOrEmpty(d1) ? d2 : d1;

                                                singleAcl.TimeAndDoors.Add(new KeyValuePair<ushort, string>(timeSchedule, device));
                                            }

                                            break;
                                        case "removecredential":
                                            controllerId = uint.Parse(line[1]);

                                            // Simulate Removal
                                            Personnel removePersonnel = new Personnel();
                                            removePersonnel.ID = Convert.ToInt32(line[3]);

                                            AccessCredential cred = new AccessCredential();
                                            cred.ID = Convert.ToInt32(line[3]);
                                            cred.CardNumber = Convert.ToUInt64(line[2]);
                                            removePersonnel.AddCredential(cred);
                                            break;
                                        // 'delay <ms>' blocks the thread running the batch for
                                        // that many milliseconds, so every later line waits for
                                        // it.
                                        case "delay":
                                            int sleepTime = int.Parse(line[1]);
                                            Logger.Info($"Delay command received... sleeping for {sleepTime}ms");
                                            Thread.Sleep(sleepTime);
                                            Logger.Info("Delay command completed...");
                                            break;
                                    }

                                    // Named commands never fall through to the numeric switch.
                                    continue;
                                }

                                // Update Controller Id for Polling
                                if (!localControllerFlag)
                                    localControllerFlag = line.Length > 2 ? UInt32.TryParse(line[2], out controllerId) : UInt32.TryParse(line[1], out controllerId);

                                switch (cmd)
                                {
                                    // All user record variants share one parser, and users are
                                    // merged on the Personnel ID taken from the database.
                                    case (int)CommandType.AddUserRecord:
                                    case (int)CommandType.AddUserRecordType2:
                                    case (int)CommandType.AddUserRecordType4:
                                    case (int)CommandType.AddUserRecordType5:
                                    case (int)CommandType.AddUserRecordType8:
                                        //Personell
                                        Personnel user = ProcessSingleUser(line);

                                        // A person seen earlier in the batch keeps a single record
                                        // and gains the new credentials. A credential with the
                                        // same card number and facility code as one already held
                                        // is dropped with a warning.
                                        Personnel p = personnel.FirstOrDefault(x => x.ID == user.ID);
                                        if (p != null)
                                        {
                                            // Merge Credentials
                                            foreach (AccessCredential cred in user.Credentials)
                                            {
                                                if (!p.Credentials.Any(z => z.CardNumber == cred.CardNumber && z.FacilityCode == cred.FacilityCode))
                                                    p.AddCredential(cred);
                                                else
                                                    Logger.Warn(string.Format("Credential [{0}]; Facility Code : [{1}]; already exists in personnel Record. Please correct this for Personnel ID : [{2}]", cred.CardNumber, cred.FacilityCode, p.ID));
                                            }
                                        }
                                        else
                                            personnel.Add(user);

                                        break;
                                    case (int)CommandType.AddCardFormat:
                                        //Card Format
                                        CardFormat cardFormat = ProcessSingleCardFormat(line);
                                        if (cardFormat == null)
                                            continue;

                                        cardFormats.Add(cardFormat);
                                        break;
                                    case (int)CommandType.AddtimeSchedule:
                                        //Timeschedule
                                        TimeSchedule ts = ProcessSingleTimeschedule(commandList.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));

                                        if (ts == null)
                                            continue;

                                        timeSchedules.Add(ts);
                                        break;
                                    case (int)CommandType.AddHolidayRecord:
                                        Holiday holiday = ProcessSingleHoliday(line);

                                        if (holiday == null)
                                            continue;

                                        holidays.Add(holiday);
                                        break;
                                    case (int)CommandType.AddAccessLevel:
                                        // A fourth token other than 0 skips the line. A 0 or
                                        // missing fourth token only sets the personnel resync
                                        // flag, which makes ProcessDownloadPersonnel run even with
                                        // no users.
                                        int aclDelete = line.Length > 3 ? Convert.ToInt32(line[3]) : 0;

                                        if (aclDelete != 0)
                                            continue;

                                        localImmediatePersonnelResync = true;
                                        break;
                                    case (int)CommandType.AddAccessLevelRecord:
                                        // A null result from a bad number skips the line without
                                        // stopping the batch.
                                        AccessLevel accessLevel = ProcessSingleACL(line);

                                        if (accessLevel == null)
                                            continue;

                                        accessLevels.Add(accessLevel);
                                        break;
                                    case (int)CommandType.AddInputs:
                                        // Addresses come from tokens 2 to 4, and debounce and hold
                                        // times from tokens 6 and 7. A token outside Int16 range
                                        // throws and ends the batch.
                                        Input input = new Input()
                                        {
                                            ControllerAddress = Int32.Parse(line[2]),
                                            SubController = Int32.Parse(line[3]),
                                            DeviceAddress = Int32.Parse(line[4]),
                                            DebounceTime = Int16.Parse(line[6]),
                                            HoldTime = Int16.Parse(line[7])
                                        };
                                        SupervisionType iSupType;
                                        // Token 5 may be a SupervisionType name or number. When
                                        // TryParse fails, the input keeps its default supervision.
                                        if (System.Enum.TryParse(line[5], out iSupType))
                                            input.Supervision = iSupType;

                                        inputs.Add(input);
                                        break;
                                    case (int)CommandType.AddOutputs:
                                        // Relay types LockFormC, Siren and NormallyClosed give
                                        // supervision value 0; every other type gives 1.
                                        int relayType = Int32.Parse(line[5]);
                                        Output output = new Output()
                                        {
                                            ControllerAddress = Int32.Parse(line[2]),
                                            SubController = Int32.Parse(line[3]),
                                            DeviceAddress = Int32.Parse(line[4]),
                                            Supervision = ((SupervisionType)(((relayType == (int)RelayType.LockFormC ||
                                            relayType == (int)RelayType.Siren) ||
                                            relayType == (int)RelayType.NormallyClosed) ? 0 : 1))
                                        };
                                        // Get Momentary Time
                                        using (conn)
                                        {
                                            conn.Open();
                                            SetAppRole(dbCmd);

                                            // DEVICES numbers outputs from 1 while DeviceAddress
                                            // counts from 0, hence the +1. Device 0 on
                                            // subcontroller 2 of controller 7 under driver 3 is
                                            // '3.7.2.O1'. With no row the pulse time becomes 0.
                                            dbCmd.CommandText = $"select momentary_time from DEVICES where ADDRESS ='{DriverId}.{output.ControllerAddress}.{output.SubController}.O{output.DeviceAddress + 1}'";
                                            int momentaryTime = Convert.ToInt32(dbCmd.ExecuteScalar());

                                            output.PulseTime = momentaryTime;
                                        }

                                        outputs.Add(output);
                                        break;
                                    case (int)CommandType.AddReaderParameters:
                                        // Token 8 packs the OSDP settings: the low three bits
                                        // choose the baud rate, bits 5 and 6 the OSDP address and
                                        // bit 7 secure channel. For example, 163 (0xA3) gives baud
                                        // code 3, so 38400, address (0x20 >> 5) = 1, and secure
                                        // channel on.
                                        int osdpFlag = Int32.Parse(line[8]);
                                        int osdpBaud = (osdpFlag & 0x7);
                                        Enum.BaudRate osdpBaudRate = Enum.BaudRate.Baud_9600;
                                        switch (osdpBaud)
                                        {
                                            case 1:
                                                osdpBaudRate = Enum.BaudRate.Baud_9600;
                                                break;
                                            case 2:
                                                osdpBaudRate = Enum.BaudRate.Baud_19200;
                                                break;
                                            case 3:
                                                osdpBaudRate = Enum.BaudRate.Baud_38400;
                                                break;
                                            case 4:
                                                osdpBaudRate = Enum.BaudRate.Baud_115200;
                                                break;
                                            case 5:
                                                osdpBaudRate = Enum.BaudRate.Baud_57600;
                                                break;
                                            case 6:
                                                osdpBaudRate = Enum.BaudRate.Baud_230400;
                                                break;
                                            // Baud codes 0 and 7 give BaudRate.None rather than
                                            // the 9600 the variable starts with.
                                            default:
                                                osdpBaudRate = Enum.BaudRate.None;
                                                break;
                                        }

                                        int osdpId = (osdpFlag & 0x60) >> 5;
                                        bool osdpSecure = ((osdpFlag & 0x80) == 0x80);

                                        Reader reader = new Reader()
                                        {
                                            ControllerAddress = int.Parse(line[2]),
                                            SubController = int.Parse(line[3]),
                                            DeviceAddress = int.Parse(line[4]),
                                            ID = line[5],
                                            OsdpBaudRate = osdpBaudRate,
                                            OsdpAddress = osdpId,
                                            OsdpSecureChannel = osdpSecure,
                                            ReaderInterface = (ReaderInterfaceType)(Convert.ToInt32(line[7]) == 7 ? 1 : 0)
                                        };
                                        readers.Add(reader);
                                        break;
                                    // Builds an AccessPoint from a long line of reader, I/O,
                                    // timing, reader mode and anti-passback fields. The reader is
                                    // looked up among readers collected earlier in this batch, by
                                    // subcontroller and device address only. Reader parameter
                                    // lines must therefore come before access point lines, or
                                    // ReaderIn stays null.
                                    case (int)CommandType.SetAccessPointData:
                                        // Controller Address
                                        Int32.Parse(line[4]);
                                        int subControllerAddress = Int32.Parse(line[6]);
                                        int deviceAddress = Int32.Parse(line[7]);

                                        // Token 31 is the offline mode and token 32 the online
                                        // mode, both decoded by DecodeReaderMode. They are written
                                        // onto the matched reader, which is the same object later
                                        // downloaded with the readers.
                                        ReaderMode offlineMode = DecodeReaderMode(int.Parse(line[31]));
                                        ReaderMode onlineMode = DecodeReaderMode(int.Parse(line[32]));

                                        Enum.AccessConfigType configType = Enum.AccessConfigType.Single;

                                        int accessPoint = Int32.Parse(line[3]);
                                        int strikeSubControllerId = Int32.Parse(line[8]);
                                        int strikeDeviceId = Int32.Parse(line[9]);
                                        int contactSubControllerId = Int32.Parse(line[13]);
                                        int contactDeviceId = Int32.Parse(line[14]);
                                        int rex1SubControllerId = Int32.Parse(line[16]);
                                        int rex1DeviceId = Int32.Parse(line[17]);
                                        int rex2SubControllerId = Int32.Parse(line[18]);
                                        int rex2DeviceId = Int32.Parse(line[19]);

                                        // Token 4 names the configuration type. On failure
                                        // TryParse writes the enum's default value over Single.
                                        System.Enum.TryParse(line[4], out configType);

                                        AccessPoint ap = new AccessPoint();
                                        Reader rdr = readers.FirstOrDefault(z => z.SubController == subControllerAddress && z.DeviceAddress == deviceAddress);
                                        if (rdr != null)
                                        {
                                            rdr.DefaultReaderMode = onlineMode;
                                            rdr.OfflineReaderMode = offlineMode;
                                        }

                                        ap.ReaderIn = rdr;
                                        ap.ID = accessPoint;
                                        ap.APConfigType = configType;
                                        ap.MasterAP = int.Parse(line[5]);
                                        ap.StrikeDuration = int.Parse(line[11]);
                                        ap.StrikeMode = int.Parse(line[12]);
                                        ap.ExtendedStrikeDuration = int.Parse(line[36]);
                                        // Both held times from tokens 37 and 15 are doubled, so a
                                        // token of 10 becomes 20.
                                        ap.ExtendedDoorHeldTime = (int.Parse(line[37]) * 2);
                                        ap.DoorHeldTime = int.Parse(line[15]) * 2;

                                        // A device id of -1 means there is no such device.
                                        // Otherwise the strike, contact and REX points are bound
                                        // to the batch's current controllerId, with the
                                        // subcontroller and device tokens from the line.
                                        if (strikeDeviceId > -1)
                                            ap.DoorStrike = new Output() { ControllerAddress = (int)controllerId, SubController = strikeSubControllerId, DeviceAddress = strikeDeviceId };

                                        if (contactDeviceId > -1)
                                            ap.DoorContact = new Input() { ControllerAddress = (int)controllerId, SubController = contactSubControllerId, DeviceAddress = contactDeviceId };

                                        if (rex1DeviceId > -1)
                                            ap.Rex1 = new Input() { ControllerAddress = (int)controllerId, SubController = rex1SubControllerId, DeviceAddress = rex1DeviceId };

                                        if (rex2DeviceId > -1)
                                            ap.Rex2 = new Input() { ControllerAddress = (int)controllerId, SubController = rex2SubControllerId, DeviceAddress = rex2DeviceId };

                                        // Tokens 26 to 28 hold the anti-passback mode and the from
                                        // and to areas. The raw mode is kept in DorveviaAPBMode
                                        // and mapped below to type, mode, timing and areas. A
                                        // value the switch does not list leaves those properties
                                        // unset.
                                        int dorveviaAPB = int.Parse(line[26]);
                                        ushort dorveviaAPBAreaFrom = ushort.Parse(line[27]);
                                        ushort dorveviaAPBAreaTo = ushort.Parse(line[28]);

                                        ap.DorveviaAPBMode = dorveviaAPB;
                                        switch (dorveviaAPB)
                                        {
                                            case 0:
                                                // APB is Disabled
                                                ap.APBType = Enum.PassbackType.None;
                                                break;
                                            case 1:
                                                // Soft APB at the Reader
                                                ap.APBMode = Enum.PassbackMode.Soft;
                                                break;
                                            case 2:
                                                // Hard Area APB
                                                ap.APBMode = Enum.PassbackMode.Hard;
                                                ap.APBType = Enum.PassbackType.Area;
                                                ap.AreaFrom = dorveviaAPBAreaFrom;
                                                ap.AreaTo = dorveviaAPBAreaTo;
                                                break;
                                            case 3:
                                                // Timed APB (Reader)
                                                ap.APBType = Enum.PassbackType.Reader;
                                                ap.APBTimed = true;
                                                break;
                                            case 4:
                                                // Timed SOFT APB (Reader)
                                                ap.APBType = Enum.PassbackType.Reader;
                                                ap.APBTimed = true;
                                                break;
                                            case 5:
                                                // Soft Area APB 
                                                ap.AreaFrom = dorveviaAPBAreaFrom;
                                                ap.AreaTo = dorveviaAPBAreaTo;
                                                break;
                                            case 6:
                                                // Timed Hard Area APB
                                                ap.APBType = Enum.PassbackType.Reader;
                                                ap.APBTimed = true;
                                                break;
                                            case 7:
                                                // Timed Soft Area APB
                                                ap.APBType = Enum.PassbackType.Reader;
                                                ap.APBTimed = true;
                                                break;
                                            case 8:
                                                // Ignore Errors
                                                break;
                                        }

                                        ap.DoorFlags = int.Parse(line[30]);
                                        // The cooldown in token 35 is multiplied by 60 for modes 6
                                        // and above, including 8, and used as is for lower modes.
                                        // Mode 6 with 5 gives 300; mode 3 with 5 gives 5.
                                        ap.APBCooldownTime = dorveviaAPB >= 6 ? int.Parse(line[35]) * 60 : int.Parse(line[35]);
                                        accessPoints.Add(ap);
                                        break;
                                    // Overrides the pulse time of an output collected earlier in
                                    // this batch. Lines with a negative subcontroller, fewer than
                                    // eight tokens or no matching output are skipped. controllerId
                                    // is retargeted from token 2 first.
                                    case (int)CommandType.SingleOutputControl:
                                        controllerId = UInt32.Parse(line[2]);
                                        int subControllerId = Int32.Parse(line[4]);
                                        if (subControllerId < 0 || line.Length <= 7)
                                            continue;

                                        uint deviceId = UInt32.Parse(line[5]);
                                        // Get Pulse Duration
                                        int pulseDuration = Int32.Parse(line[6]);

                                        Output temp = outputs.FirstOrDefault(x =>
                                            x.ControllerAddress == controllerId && x.SubController == subControllerId &&
                                            x.DeviceAddress == deviceId);

                                        if (temp == null)
                                            continue;
                                        temp.PulseTime = pulseDuration;

                                        break;
                                    case (int)CommandType.CloseReader:
                                        controllerId = UInt32.Parse(line[1]);
                                        uint devId = UInt32.Parse(line[1]);
                                        string readerDevAddress = line.Length > 2 ? line[2] : string.Empty;
                                        int rMode = int.Parse(line[3]);
                                        int pulseDur = int.Parse(line[4]);
                                        RelayMode relayMode = RelayMode.Unknown;

                                        // Mode numbers 1 to 4 map to Off, On, Momentary and
                                        // Repeating. Any other number stays Unknown and is still
                                        // sent.
                                        switch (rMode)
                                        {
                                            case 1:
                                                relayMode = RelayMode.Off;
                                                break;
                                            case 2:
                                                relayMode = RelayMode.On;
                                                break;
                                            case 3:
                                                relayMode = RelayMode.Momentary;
                                                break;
                                            case 4:
                                                relayMode = RelayMode.Repeating;
                                                break;
                                        }

                                        // Actual Call to Control
                                        ExecuteControlPointCommand(controllerId, devId, readerDevAddress, relayMode, pulseDur);
                                        break;
                                    case (int)CommandType.SetReaderMode:
                                        controllerId = UInt32.Parse(line[1]);
                                        UInt32.Parse(line[1]);
                                        string readerAddress = line.Length > 2 ? line[2] : string.Empty;
                                        int mode = int.Parse(line[3]);

                                        // Actual Call to Mode
                                        ExecuteReaderCommand(controllerId, readerAddress, mode);
                                        break;
                                    case (int)CommandType.SetIOBrdContctMask:
                                        controllerId = UInt32.Parse(line[1]);
                                        ushort maskedInput = ushort.Parse(line[2]);
                                        // Any positive fourth token masks the forced-door alarm; 0
                                        // or a negative value unmasks it.
                                        Enum.DoorMaskType maskType = int.Parse(line[3]) > 0 ? Enum.DoorMaskType.MaskDoorForced : Enum.DoorMaskType.UnmaskDoorForced;

                                        // Actual Call to Mask
                                        ProcessMaskContact(controllerId, maskedInput, maskType);

                                        break;
                                    case (int)CommandType.SetIOBrdStrkMask:
                                        controllerId = UInt32.Parse(line[1]);
                                        ushort maskedStrike = ushort.Parse(line[2]);
                                        // Strike lines reuse ProcessMaskContact; only the mask
                                        // type distinguishes them from contact lines.
                                        Enum.DoorMaskType strikeMask = int.Parse(line[3]) > 0 ? Enum.DoorMaskType.StrikeMasked : Enum.DoorMaskType.StrikeNormal;

                                        // Actual Call to Mask
                                        ProcessMaskContact(controllerId, maskedStrike, strikeMask);

                                        break;
                                    case (int)CommandType.SetIOBrdControllerOutput:
                                        controllerId = UInt32.Parse(line[1]);
                                        UInt32.Parse(line[1]);
                                        string controllerOutputAddress = line.Length > 2 ? line[2] : string.Empty;

                                        // Actual Call to Unlock
                                        MomentaryUnlock(controllerId, controllerOutputAddress);

                                        break;
                                    case (int)CommandType.ExecuteMacro:
                                        // The macro runs immediately on the controller from token
                                        // 1, before any of the batch's collected lists are
                                        // downloaded.
                                        controllerId = UInt32.Parse(line[1]);
                                        int macroId = int.Parse(line[2]);

                                        // Actual Call to Macro
                                        ProcessExecuteMacro(controllerId, macroId);
                                        break;
                                    case (int)CommandType.ControlTimeSchedule:
                                        // This case has its own try block, so a malformed line
                                        // only logs a warning and the batch goes on.
                                        try
                                        {
                                            controllerId = UInt32.Parse(line[1]);
                                            UInt32 tsId = UInt32.Parse(line[2]);
                                            Enum.ScheduleCommand sCommand = (Enum.ScheduleCommand)(int)UInt32.Parse(line[3]);

                                            ProcessTimeScheduleCommand(controllerId, tsId, sCommand);
                                        }
                                        catch
                                        {
                                            Logger.Warn("Could not process Time Schedule Control : - [" + commandList + "]");
                                        }
                                        break;
                                    case (int)CommandType.ResetControllerDefaults:
                                        controllerId = UInt32.Parse(line[1]);

                                        ProcessResetController(controllerId);
                                        break;
                                    // ResetHardware ends in the same call as
                                    // ResetControllerDefaults, using the controller from token 1.
                                    case (int)CommandType.ResetHardware:
                                        controllerId = UInt32.Parse(line[1]);
                                        UInt32 cId = UInt32.Parse(line[2]);

                                        ProcessResetController(controllerId);
                                        break;
                                    case (int)CommandType.IS2000TimeSync:
                                        //Sync Time
                                        controllerId = UInt32.Parse(line[1]);

                                        conn.Open();
                                        SetAppRole(dbCmd);
                                        // Reads both NTP server settings. Empty values are
                                        // dropped, so useNtp reflects configured servers only.
                                        dbCmd.CommandText = "SELECT mvalue from GLOBAL_SETTINGS where mfield in ('NTP_Server1', 'NTP_Server2')";
                                        DataTable ntpTable = new DataTable();
                                        dbAdap.SelectCommand = dbCmd;
                                        dbAdap.Fill(ntpTable);

                                        List<string> ntpServers = new List<string>();

                                        foreach (DataRow rw in ntpTable.Rows)
                                        {
                                            string ntp = Convert.ToString(rw["mValue"]);
                                            if (!string.IsNullOrEmpty(ntp))
                                                ntpServers.Add(ntp);
                                        }

                                        bool useNtp = ntpServers.Count > 0;

                                        // hasDST is passed as true on every sync from this class.
                                        ProcessSetControllerTime(controllerId, true, useNtp, ntpServers);

                                        break;
                                    case (int)CommandType.MaskInput:
                                        controllerId = UInt32.Parse(line[1]);
                                        ushort inputId = ushort.Parse(line[2]);
                                        bool mask = Int32.Parse(line[3]) > 0;

                                        ProcessMaskInput(controllerId, inputId, mask);
                                        break;
                                    case (int)CommandType.DisableTimeSchedule:
                                        bool tsDisable = line[3].Equals("1");
                                        int tsCommandMask = int.Parse(line[4]);
                                        string tsEntities = line[5];
                                        int actionMask = -1;
                                        int timeScheduleMask = -1;

                                        if (line.Length > 6)
                                            actionMask = int.Parse(line[6]);

                                        if (line.Length > 7)
                                            timeScheduleMask = int.Parse(line[7]);

                                        break;
                                    case (int)CommandType.ResetController:
                                        controllerId = UInt32.Parse(line[1]);
                                        ProcessRebootController(controllerId);
                                        break;
                                    // Only retargets the batch: collected lists go to the
                                    // controller in token 2 unless a later line changes it again.
                                    case (int)CommandType.SetControllerAddress:
                                        controllerId = UInt32.Parse(line[2]);
                                        break;
                                    case (int)CommandType.SetDaylightSavingTime:
                                        string dstPeriod = string.Format("{0}-{1}-{2} {3}:{4}:{5}|{6}-{7}-{8} {9}:{10}:{11}",
                                            line[3], line[4], line[2], line[5], line[6], line[7], line[9], line[10], line[8], line[11], line[12], line[13]);
                                        break;
                                    // Collects credentials for ProcessDeleteCredential. Token 2 is
                                    // the card number, token 3 the credential id and token 4 the
                                    // personnel id.
                                    case (int)CommandType.AddPersonnelCredentialList:
                                        controllerId = UInt32.Parse(line[1]);
                                        int personnelId = Int32.Parse(line[4]);
                                        int credentialId = Convert.ToInt32(line[3]);
                                        UInt64 credential = Convert.ToUInt64(line[2]);
                                        Personnel deletedPersonnel = deletedPersonnelCredentials.FirstOrDefault(z => z.ID.Equals(personnelId));
                                        if (deletedPersonnel == null)
                                            deletedPersonnel = new Personnel()
                                            {
                                                ID = personnelId
                                            };

                                        AccessCredential c = new AccessCredential()
                                        {
                                            ID = credentialId,
                                            CardNumber = credential
                                        };

                                        deletedPersonnel.Credentials.Add(c);
                                        deletedPersonnelCredentials.Add(deletedPersonnel);

                                        break;
                                    // Trigger fields sit at tokens 3 to 18, the last eight being
                                    // four TVars and four Args. A malformed or short line is
                                    // logged and skipped without ending the batch.
                                    case (int)CommandType.AddTrigger:
                                        try
                                        {
                                            Trigger trigger = new Trigger();
                                            trigger.TriggerId = Int32.Parse(line[3]);
                                            trigger.TrigCmd = (TriggerCommand)Int32.Parse(line[4]);
                                            trigger.ProcedureId = Int32.Parse(line[5]);
                                            trigger.TrigSource = (TriggerSource)(Int32.Parse(line[6]));
                                            trigger.SourceId = Int32.Parse(line[7]);
                                            trigger.TransType = (TriggerTransactionType)(Int32.Parse(line[8]));
                                            trigger.CodeMap = Int64.Parse(line[9]);
                                            trigger.ScheduleId = Int32.Parse(line[10]);
                                            trigger.TVars = new int[] { Int32.Parse(line[11]), Int32.Parse(line[12]), Int32.Parse(line[13]), Int32.Parse(line[14]) };
                                            trigger.Args = new int[] { Int32.Parse(line[15]), Int32.Parse(line[16]), Int32.Parse(line[17]), Int32.Parse(line[18]) };

                                            triggers.Add(trigger);
                                        }
                                        catch
                                        {
                                            Logger.Warn("Could not process trigger : - [" + commandList + "]");
                                        }
                                        break;
                                    // Procedure steps: token 3 is the procedure id and token 4 the
                                    // action. ClearAction only queues the id for deletion. Other
                                    // actions are appended to that procedure's list in line order,
                                    // with every token from position 5 on as parameters.
                                    case (int)CommandType.ExecuteProcedure:
                                        try
                                        {
                                            int procedureId = Int32.Parse(line[3]);
                                            int actionId = Int32.Parse(line[4]);
                                            MacroActionType action = (MacroActionType)(Int32.Parse(line[4]));

                                            if (action == MacroActionType.ClearAction)
                                            {
                                                deleteProcedures.Add(procedureId);
                                                continue;
                                            }

                                            // Steps with the same procedure id collect into one
                                            // Procedure, created the first time its id is seen.
                                            Procedure proc = procedures.FirstOrDefault(x => x.ProcedureId == procedureId);

                                            if (proc == null)
                                            {
                                                proc = new Procedure()
                                                {
                                                    ProcedureId = procedureId
                                                };
                                                procedures.Add(proc);
                                            }

                                            ProcedureAction procAction = new ProcedureAction();
                                            procAction.Action = action;
                                            procAction.CommandParameters = new ArraySegment<string>(line, 5, line.Length - 5).ToArray();

                                            // A first parameter of [SCP_NUM] is replaced by the
                                            // current controllerId, so with controller 7 the
                                            // parameters '[SCP_NUM] 4' become '7 4'.
                                            if (procAction.CommandParameters.Length > 0 && procAction.CommandParameters[0].Equals("[SCP_NUM]"))
                                            {
                                                procAction.CommandParameters[0] = controllerId.ToString();
                                            }

                                            proc.Actions.Add(procAction);
                                        }
                                        catch
                                        {
                                            Logger.Warn("Could not process macro : - [" + commandList + "]");
                                        }
                                        break;

                                    case (int)CommandType.UpgradeFirmwarePackage:
                                        controllerId = UInt32.Parse(line[1]);
                                        uint subcontrollerId = UInt32.Parse(line[2]);
                                        string firmwareFilename = line[3];
                                        ProcessUpgradeFirmware(controllerId, subcontrollerId, firmwareFilename);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                    }
                }
                // Collected lists are sent only when the service implements IAccessControlService,
                // and each call is made only when its list has entries. The one exception is
                // personnel, which is also sent empty when a resync was requested.
                if (this is IAccessControlService ss)
                {
                    // Controller Configuration
                    if (inputs.Count > 0 || outputs.Count > 0 || readers.Count > 0 || accessPoints.Count > 0)
                        ss.ProcessDownloadHardware(controllerId, inputs, outputs, readers, accessPoints, subControllers, localTimeScheduleDisablePulseCheck);
                    // Card Formats
                    if (cardFormats.Count > 0)
                        ss.ProcessDownloadCardFormat(controllerId, cardFormats);
                    // Time Schedule
                    if (timeSchedules.Count > 0)
                        ss.ProcessDownloadSchedule(controllerId, timeSchedules, localImmediateTimeScheduleResync);
                    // Holidays
                    if (holidays.Count > 0)
                        ss.ProcessDownloadHoliday(controllerId, holidays);
                    // ACL
                    if (accessLevels.Count > 0)
                        ss.ProcessDownloadACL(controllerId, accessLevels, localImmediateACLResync);
                    // Personnel
                    if (personnel.Count > 0 || localImmediatePersonnelResync)
                        ss.ProcessDownloadPersonnel(controllerId, personnel, localImmediatePersonnelResync);
                    // Triggers/Macros
                    if (triggers.Count > 0 || procedures.Count > 0)
                        ss.ProcessDownloadTriggersAndMacros(controllerId, triggers, procedures, deleteProcedures);
                    // Personnel Credentail Delete
                    if (deletedPersonnelCredentials.Count > 0)
                        ss.ProcessDeleteCredential(controllerId, deletedPersonnelCredentials);
                }
            }
            catch (Exception x)
            {
                // Any uncaught failure logs the line being processed, and nothing collected in the
                // batch is downloaded.
                Logger.Error(x, "Could not process command : [" + currentCommand + "]\n");
            }
        }

        /// <summary>
        /// Processesessed the special commands - This should be overriden in child classes and custom logic applied if applicable.
        /// </summary>
        /// <param name="splitString"></param>
        protected virtual bool ExecuteSpecialCommandProcessing(String[] splitString)
        {
            // The base version lets every line through; overrides return true to consume a line
            // before standard parsing.
            return false;
        }

        /// <summary>
        /// The poll controller.
        /// </summary>
        /// <param name="splitString">
        ///     The split string.
        /// </param>
        protected virtual void PollController(String[] splitString)
        {
            try
            {
                UInt32 controllerId = Convert.ToUInt32(splitString[1]);
                bool fullPoll = splitString[2].Equals("1");
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }

        protected void SendToEventServer()
        {

        }

        protected void ResolveDllHell(object sender, ResolveEventArgs rea)
        {
        }

        /// <summary>
        /// Processesessed the single event.
        /// </summary>
        /// <param name="msg">
        ///     The msg.
        /// </param>
        protected override void ProcessSingleEvent(UEventArgs msg)
        {
            // Works out the event's source address, descriptions, region and cardholder, records
            // the event, then runs triggers and post processing. A null event is ignored without
            // logging.
            if (msg == null)
                return;

            string gndSourceId = string.Empty;
            string gndSourceTypeDesc = string.Empty;
            string gndEventLoc = string.Empty;
            double gndSourceRegionId = 0;
            int personnelIdEvnt = 0;
            string gndSourceRegionDesc = string.Empty;
            string gndEventTypeDesc = string.Empty;
            string gndEvent = string.Empty;
            DataSet dtst;
            // recordedEvent stays true when the special hook consumes the event, so triggers then
            // run as if the event had been recorded.
            bool recordedEvent = true;

            try
            {
                ConsoleLogger.Trace($"ProcessSingleEvent - ControllerID [{msg.ControllerID}] - Event Code: [{msg.EventCode}] - EventId : [{msg.EventID}]");

                // When ExeucteSpecialEventProcessing returns true, the lookups and RecordEvent are
                // skipped. ExecuteEventTriggers and ExecutePostEventProcessing still run, with an
                // empty source id.
                if (!ExeucteSpecialEventProcessing(msg))
                {
                    switch (msg.Source)
                    {
                        case EventSource.Driver:
                            // Driver events use the driver id as the source. Any Data2 text
                            // becomes the event description and is cleared from the message before
                            // recording.
                            gndSourceId = UBaseService.DriverId.ToString();
                            DataRow driverRow = GetDriverInfo(gndSourceId);
                            if (driverRow != null)
                            {
                                gndSourceTypeDesc = Convert.ToString(driverRow["Description"]);
                            }
                            if (!string.IsNullOrEmpty(msg.Data2))
                            {
                                gndEvent = msg.Data2;
                                msg.Data2 = string.Empty;
                            }
                            break;
                        case EventSource.Controller:
                            // Controller events use 'DriverId.ControllerID'. The lookup must
                            // return at least one row in its first table, and a second table, when
                            // present, supplies the region.
                            gndSourceId = $"{UBaseService.DriverId}.{msg.ControllerID}";
                            dtst = GetControllerInfo(gndSourceId);

                            gndSourceTypeDesc = dtst.Tables[0].Rows[0]["Description"].ToString();

                            if (dtst.Tables.Count == 2 && dtst.Tables[1].Rows.Count > 0)
                            {
                                gndSourceRegionId = Convert.ToDouble(dtst.Tables[1].Rows[0]["region_id"]);
                                gndSourceRegionDesc = dtst.Tables[1].Rows[0]["Description"].ToString();
                            }

                            //HANDLE SPECIAL EVTCODE SITUATIONS
                            string prefix = msg.EventCode.Substring(0, 2);
                            switch (prefix)
                            {
                                case "TS":
                                    string condition1 = $"region_id={gndSourceRegionId} AND timeschedule_id={msg.DeviceID}";
                                    gndEvent = Convert.ToString(GetSingleDatabaseValue("timeschedule_descriptions", "description", condition1));
                                    break;
                                case "TC":
                                    string condition2 = $"controller_address='{UBaseService.DriverId}.{msg.ControllerID}' AND trigger_id='{msg.DeviceID}'";
                                    gndEvent = Convert.ToString(GetSingleDatabaseValue("triggers", "description", condition2));
                                    break;
                                case "MC":
                                    string condition3 = $"controller_address='{UBaseService.DriverId}.{msg.ControllerID}' AND macro_id='{msg.DeviceID}'";
                                    gndEvent = Convert.ToString(GetSingleDatabaseValue("macro_descriptions", "description", condition3));
                                    // Process Option for a macro (DB-based Execution)
                                    ProcessMacroEvent(msg, gndEvent);
                                    break;
                            }
                            break;
                        case EventSource.SubController:
                            // Subcontroller events add the subcontroller to the address. An empty
                            // first table leaves the description empty rather than failing.
                            gndSourceId = $"{UBaseService.DriverId}.{msg.ControllerID}.{msg.SubControllerID}";
                            dtst = GetSubcontrollerInfo(gndSourceId);

                            if (dtst.Tables[0].Rows.Count > 0)
                            {
                                gndSourceTypeDesc = dtst.Tables[0].Rows[0]["Description"].ToString();
                            }

                            if (dtst.Tables.Count == 2 && dtst.Tables[1].Rows.Count > 0)
                            {
                                gndSourceRegionId = Convert.ToDouble(dtst.Tables[1].Rows[0]["region_id"]);
                                gndSourceRegionDesc = dtst.Tables[1].Rows[0]["Description"].ToString();
                            }
                            break;
                        case EventSource.Control:
                            gndSourceId = $"{UBaseService.DriverId}.{msg.ControllerID}.{msg.SubControllerID}.O{msg.DeviceID}";
                            dtst = GetDeviceInfo(gndSourceId);

                            // Control lookups tolerate an empty first table and then leave both
                            // descriptions empty.
                            gndEventTypeDesc = dtst.Tables[0].Rows.Count > 0 ? dtst.Tables[0].Rows[0]["Device_Type"].ToString() : string.Empty;
                            gndSourceTypeDesc = dtst.Tables[0].Rows.Count > 0 ? dtst.Tables[0].Rows[0]["Description"].ToString() : string.Empty;

                            if (dtst.Tables.Count == 2 && dtst.Tables[1].Rows.Count > 0)
                            {
                                gndSourceRegionId = Convert.ToDouble(dtst.Tables[1].Rows[0]["region_id"]);
                                gndSourceRegionDesc = dtst.Tables[1].Rows[0]["Description"].ToString();
                            }
                            break;
                        case EventSource.Monitor:
                            gndSourceId = $"{UBaseService.DriverId}.{msg.ControllerID}.{msg.SubControllerID}.I{msg.DeviceID}";
                            dtst = GetDeviceInfo(gndSourceId);

                            // Monitor lookups read the first row without checking, so the device
                            // row must exist or the event is not recorded.
                            gndEventTypeDesc = dtst.Tables[0].Rows[0]["Device_Type"].ToString();
                            gndSourceTypeDesc = dtst.Tables[0].Rows[0]["Description"].ToString();

                            if (dtst.Tables.Count == 2 && dtst.Tables[1].Rows.Count > 0)
                            {
                                gndSourceRegionId = Convert.ToDouble(dtst.Tables[1].Rows[0]["region_id"]);
                                gndSourceRegionDesc = dtst.Tables[1].Rows[0]["Description"].ToString();
                            }
                            break;
                        case EventSource.Reader:
                            gndSourceId = $"{UBaseService.DriverId}.{msg.ControllerID}.{msg.SubControllerID}.R{msg.DeviceID}";
                            dtst = GetDeviceInfo(gndSourceId);

                            // Reader events take the region even when the device row is missing.
                            // The descriptions and the cardholder lookup need that row.
                            if (dtst.Tables.Count == 2 && dtst.Tables[1].Rows.Count > 0)
                            {
                                gndSourceRegionId = Convert.ToDouble(dtst.Tables[1].Rows[0]["region_id"]);
                                gndSourceRegionDesc = dtst.Tables[1].Rows[0]["Description"].ToString();
                            }

                            if (dtst.Tables[0].Rows.Count > 0)
                            {
                                gndEventTypeDesc = dtst.Tables[0].Rows[0]["Device_Type"].ToString();
                                gndSourceTypeDesc = dtst.Tables[0].Rows[0]["Description"].ToString();

                                // HANDLE SPECIAL RO EVENT CODES EVENT DETAIL AND READER-USER LAST USED FIELD UPDATE.
                                if (msg.EventCode.StartsWith("RO"))
                                {
                                    // RO011 is described as Facility Code, and RO040 keeps an
                                    // empty description. Every other RO code is matched to a
                                    // cardholder.
                                    if (msg.EventCode.Equals("RO011", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        gndEvent = "Facility Code";
                                    }
                                    else if (!msg.EventCode.Equals("RO040"))
                                    {
                                        DataRow evenUserDataRow = null;

                                        // CHECK IF CREDENTIAL ID HAS BEEN SET
                                        if (!string.IsNullOrEmpty(msg.CredentialID))
                                        {
                                            evenUserDataRow = GetPersonnelDataByCredentialId(msg.CredentialID);
                                            if (evenUserDataRow != null && !Convert.ToString(evenUserDataRow["credential_number"]).Equals(msg.Data2))
                                                evenUserDataRow = null;
                                        }

                                        if (evenUserDataRow == null)
                                        {
                                            // GET USER RECORD FROM EVENT DATA (CARD NUMBER)
                                            if (!string.IsNullOrEmpty(msg.FacilityCode))
                                                evenUserDataRow = GetPersonnelData(msg.Data2, msg.FacilityCode);
                                            else
                                                evenUserDataRow = GetPersonnelData(msg.Data2);
                                        }

                                        // No match gives the text 'Not in Database ' with a
                                        // trailing space, and the personnel id stays 0.
                                        if (evenUserDataRow == null)
                                            gndEvent = "Not in Database ";
                                        else
                                        {
                                            gndEvent = Convert.ToString(evenUserDataRow["name"]);
                                            personnelIdEvnt = Convert.ToInt32(evenUserDataRow["id"]);

                                            // UPDATE PERSONNEL TABLE WITH LAST READER AND LAST USED FIELDS
                                            if (PERSONNEL_UPDATE_LAST_USED.Contains(msg.EventCode))
                                            {
                                                using (DbConnection conn = DbFactory.CreateConnection())
                                                {
                                                    using (DbCommand cmd = DbFactory.CreateCommand())
                                                    {
                                                        using (DbDataAdapter da = DbFactory.CreateDataAdapter())
                                                        {
                                                            conn.ConnectionString = DBConnString;
                                                            conn.Open();
                                                            cmd.Connection = conn;

                                                            SetAppRole(cmd);
                                                            // The event time is bound as a parameter, while the
                                                            // reader address and personnel id are placed into
                                                            // the SQL text.
                                                            cmd.CommandText = $"UPDATE PERSONNEL set last_used=@lastUsed, last_reader='{gndSourceId}' WHERE id={personnelIdEvnt}";
                                                            AddParameter(cmd, "@lastUsed", msg.EventTime);
                                                            cmd.ExecuteNonQuery();
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            break;
                        case EventSource.Door:
                            gndSourceId = $"{UBaseService.DriverId}.{msg.ControllerID}.{msg.SubControllerID}.D{msg.DeviceID}";
                            dtst = GetDeviceInfo(gndSourceId);

                            // Door lookups also read the first row without checking, so the door
                            // device row must exist.
                            gndEventTypeDesc = dtst.Tables[0].Rows[0]["Device_Type"].ToString();
                            gndSourceTypeDesc = dtst.Tables[0].Rows[0]["Description"].ToString();

                            if (dtst.Tables.Count == 2 && dtst.Tables[1].Rows.Count > 0)
                            {
                                gndSourceRegionId = Convert.ToDouble(dtst.Tables[1].Rows[0]["region_id"]);
                                gndSourceRegionDesc = dtst.Tables[1].Rows[0]["Description"].ToString();
                            }

                            if (msg.EventCode.StartsWith("RO"))
                            {
                                if (msg.EventCode.Equals("RO011", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    gndEvent = "Facility Code";
                                }
                                else
                                {
                                    // Door RO events look up by card number only, with no facility
                                    // code or credential id, and do not update the last-used
                                    // fields.
                                    DataRow evenUserDataRow = GetPersonnelData(msg.Data2);
                                    gndEvent = evenUserDataRow == null ? "Not in Database " : evenUserDataRow["name"].ToString();
                                }
                            }
                            break;
                    }
                    // RecordEvent's result is passed on so triggers and post processing know
                    // whether the event was stored.
                    recordedEvent = RecordEvent(msg, gndSourceId, gndSourceTypeDesc, gndEventLoc, gndEvent, gndSourceRegionId, gndSourceRegionDesc, personnelIdEvnt, gndEventTypeDesc);
                }

                ExecuteEventTriggers(msg.EventCode, gndSourceId, recordedEvent);
                ExecutePostEventProcessing(msg, recordedEvent);
            }
            catch (Exception x)
            {
                // A lookup failure anywhere logs the event and skips RecordEvent, triggers and
                // post processing for it.
                Logger.Error(x);
                Logger.Error("Could not process event - Evt Code:{0}", msg.ToString());
            }
        }

        /// <summary>
        /// Returns the first personnel row owning a credential with this number, or null. Query
        /// failures are swallowed and also return null, so callers treat a database error like an
        /// unknown card. The command times out after 20 seconds, and a null card number is sent as
        /// an empty string.
        /// </summary>
        protected virtual DataRow GetPersonnelData(string cardNumber)
        {
            DataRow driverRow = null;

            using (DbConnection conn = DbFactory.CreateConnection())
            {
                using (DbCommand dcm = DbFactory.CreateCommand())
                {
                    using (DbDataAdapter da = DbFactory.CreateDataAdapter())
                    {
                        try
                        {
                            conn.ConnectionString = DBConnString;
                            conn.Open();
                            dcm.Connection = conn;
                            dcm.CommandTimeout = 20;

                            SetAppRole(dcm);
                            dcm.CommandText = "SELECT personnel.id, personnel.first_name, personnel.last_name, personnel.ai_id, personnel.name from personnel INNER JOIN credentials on personnel.id = credentials.record_id where credentials.credential_number = @cardNumber";
                            DbParameter cardParam = dcm.CreateParameter();
                            cardParam.ParameterName = "@cardNumber";
                            cardParam.Value = (object)cardNumber ?? string.Empty;
                            dcm.Parameters.Add(cardParam);
                            da.SelectCommand = dcm;
                            DataTable dt = new DataTable();
                            da.Fill(dt);

                            if (dt.Rows.Count > 0) { driverRow = dt.Rows[0]; }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            return driverRow;
        }

        /// <summary>
        /// Same as the card-only lookup, but the facility code must also match. A null facility
        /// code is sent as an empty string.
        /// </summary>
        protected virtual DataRow GetPersonnelData(string cardNumber, string facilityCode)
        {
            DataRow driverRow = null;
            using (DbConnection conn = DbFactory.CreateConnection())
            {
                using (DbCommand dcm = DbFactory.CreateCommand())
                {
                    using (DbDataAdapter da = DbFactory.CreateDataAdapter())
                    {
                        try
                        {
                            conn.ConnectionString = DBConnString;
                            conn.Open();
                            dcm.Connection = conn;
                            dcm.CommandTimeout = 20;
                            SetAppRole(dcm);
                            dcm.CommandText =
                                "SELECT personnel.id, personnel.first_name, personnel.last_name, personnel.ai_id, personnel.name from personnel INNER JOIN credentials on personnel.id = credentials.record_id " +
                                "where credentials.credential_number = @cardNumber AND credentials.facility_code = @facilityCode";
                            DbParameter cardParam = dcm.CreateParameter();
                            cardParam.ParameterName = "@cardNumber";
                            cardParam.Value = (object)cardNumber ?? string.Empty;
                            dcm.Parameters.Add(cardParam);
                            DbParameter facilityParam = dcm.CreateParameter();
                            facilityParam.ParameterName = "@facilityCode";
                            facilityParam.Value = (object)facilityCode ?? string.Empty;
                            dcm.Parameters.Add(facilityParam);
                            da.SelectCommand = dcm;
                            DataTable dt = new DataTable();
                            da.Fill(dt);

                            if (dt.Rows.Count > 0) { driverRow = dt.Rows[0]; }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            return driverRow;
        }

        /// <summary>
        /// Looks up by credentials.id and also returns credential_number, which ProcessSingleEvent
        /// compares with the card number in the event before trusting the match.
        /// </summary>
        protected virtual DataRow GetPersonnelDataByCredentialId(string credentialId)
        {
            DataRow driverRow = null;
            using (DbConnection conn = DbFactory.CreateConnection())
            {
                using (DbCommand dcm = DbFactory.CreateCommand())
                {
                    using (DbDataAdapter da = DbFactory.CreateDataAdapter())
                    {
                        try
                        {
                            conn.ConnectionString = DBConnString;
                            conn.Open();
                            dcm.Connection = conn;
                            dcm.CommandTimeout = 20;
                            SetAppRole(dcm);
                            dcm.CommandText = "SELECT personnel.id, personnel.first_name, personnel.last_name, personnel.ai_id, personnel.name, credentials.credential_number from personnel INNER JOIN credentials on personnel.id = credentials.record_id where credentials.id = @credentialId";
                            DbParameter credentialParam = dcm.CreateParameter();
                            credentialParam.ParameterName = "@credentialId";
                            credentialParam.Value = (object)credentialId ?? string.Empty;
                            dcm.Parameters.Add(credentialParam);
                            da.SelectCommand = dcm;
                            DataTable dt = new DataTable();
                            da.Fill(dt);

                            if (dt.Rows.Count > 0) { driverRow = dt.Rows[0]; }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            return driverRow;
        }

        /// <summary>
        /// Looks up a person directly by personnel.id, returning null on no match or on any
        /// failure, like the other lookups.
        /// </summary>
        protected virtual DataRow GetPersonnelDataByPersonnelId(string personnelId)
        {
            DataRow driverRow = null;
            using (DbConnection conn = DbFactory.CreateConnection())
            {
                using (DbCommand dcm = DbFactory.CreateCommand())
                {
                    using (DbDataAdapter da = DbFactory.CreateDataAdapter())
                    {
                        try
                        {
                            conn.ConnectionString = DBConnString;
                            conn.Open();
                            dcm.Connection = conn;
                            dcm.CommandTimeout = 20;
                            SetAppRole(dcm);
                            dcm.CommandText = "SELECT personnel.id, personnel.first_name, personnel.last_name, personnel.ai_id, personnel.name from personnel WHERE personnel.id = @personnelId";
                            DbParameter personnelParam = dcm.CreateParameter();
                            personnelParam.ParameterName = "@personnelId";
                            personnelParam.Value = (object)personnelId ?? string.Empty;
                            dcm.Parameters.Add(personnelParam);
                            da.SelectCommand = dcm;
                            DataTable dt = new DataTable();
                            da.Fill(dt);

                            if (dt.Rows.Count > 0) { driverRow = dt.Rows[0]; }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            return driverRow;
        }


        /// <summary>
        /// Maps mode numbers 1 to 8 to reader modes; 0 and any other value give ReaderMode.Default.
        /// For example, 7 gives CardAndPIN and 9 gives Default.
        /// </summary>
        protected ReaderMode DecodeReaderMode(int mode)
        {
            ReaderMode temp = ReaderMode.Default;

            switch (mode)
            {
                case 1:
                    temp = ReaderMode.Disabled;
                    break;
                case 2:
                    temp = ReaderMode.Unlocked;
                    break;
                case 3:
                    temp = ReaderMode.Rex_Only;
                    break;
                case 4:
                    temp = ReaderMode.Facility;
                    break;
                case 5:
                    temp = ReaderMode.Card_Only;
                    break;
                case 6:
                    temp = ReaderMode.PIN;
                    break;
                case 7:
                    temp = ReaderMode.CardAndPIN;
                    break;
                case 8:
                    temp = ReaderMode.CardOrPIN;
                    break;
            }
            return temp;
        }

        /// <summary>
        /// Starts the driver behind the door licence: when the polled controllers need more doors
        /// than licensed, nothing else starts and the service stops. Otherwise the driver's
        /// manager (its Manager field) is started, its controllers are loaded, and the command
        /// folder and database are watched.
        /// </summary>
        public override void StartDriver()
        {
            // The base start runs first. The event handler is attached before the licence check,
            // so events raised from then on are handled.
            base.StartDriver();
            DriverEventAvailable += HandleSingleEvent;
            // When LicenseCheck sets StopService, the method returns here, so no manager,
            // controllers or command watcher start.
            LicenseCheck();
            if (StopService)
                return;

            // The manager is read once through reflection. Without a Manager field, the event
            // hookups and Start are skipped, but controllers are still populated.
            UBaseManager manager = DriverManager;
            if (manager != null)
            {
                manager.ManagerEventAvailable += HandleSingleEvent;
                manager.ControllerEventAvailable += HandleControllerEventList;
                manager.DebugEventAvailable += HandleDebugEvent;
                manager.Start();
            }
            PopulateInitialControllers();
            // Commands are read from the driver's local Commands folder, and this path must be set
            // before StartCommandWatcher runs.
            CommandFolderPath = $@"{LocalDriverPath}\Commands\";
            StartCommandWatcher();
            // HS001 is raised as a driver event once startup completes, using DriverId as the
            // controller id.
            OnDriverEventAvailable(new UEventArgs { Source = EventSource.Driver, EventCode = "HS001", EventTime = DateTime.Now, ControllerID = (uint)DriverId });
        }

        /// <summary>
        /// Stops what StartDriver started: the manager, the command watchers (the database one through StopService) and the events.
        /// </summary>
        public override void StopDriver()
        {
            base.StopDriver();
            // Each step tolerates a missing manager or timer. Setting both timers to
            // Timeout.Infinite stops further callbacks.
            DriverManager?.Stop();
            CommandFolderWatcherTimer?.Change(Timeout.Infinite, Timeout.Infinite);
            FileCommandWatcherTimer?.Change(Timeout.Infinite, Timeout.Infinite);
            DriverStopMessage();
            DriverEventAvailable -= HandleSingleEvent;
            // StopService is set last, after the handler is detached.
            StopService = true;
        }

        /// <summary>
        /// Reads an instance field named Manager from the runtime type by reflection, public or
        /// not. If the field is absent or is not a UBaseManager, the result is null. The value is
        /// read again on every access.
        /// </summary>
        private UBaseManager DriverManager => GetType().GetField("Manager", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)?.GetValue(this) as UBaseManager;

        /// <summary>
        /// Service spoecific license check
        /// </summary>
        protected override void LicenseCheck()
        {
            // Counts the doors used by this driver's polled controllers and compares the total
            // with LicensedDoorCount.
            try
            {
                using (DbConnection conn = DbFactory.CreateConnection())
                {
                    using (DbCommand sql = DbFactory.CreateCommand())
                    {
                        using (DbDataAdapter da = DbFactory.CreateDataAdapter())
                        {
                            int usedDoors = 0;
                            DataTable dt = new DataTable();
                            conn.ConnectionString = DBConnString;
                            da.SelectCommand = sql;
                            conn.Open();
                            sql.Connection = conn;
                            sql.CommandTimeout = 20;

                            SetAppRole(sql);

                            // Controllers belong to this driver when their address starts with
                            // 'DriverId.', and they count only when poll is 1.
                            sql.CommandText = $"SELECT address,dialect from controllers where address like '{UBaseService.DriverId}.%' AND poll=1";
                            da.Fill(dt);

                            foreach (DataRow row in dt.Rows)
                            {
                                // A NULL dialect is read as 0. Download and add-on dialects count
                                // two doors each, the enterprise dialect one, and any other value
                                // none. For example, two download-dialect controllers plus one
                                // enterprise controller use 5 doors.
                                int dialect = row["dialect"] == DBNull.Value ? 0 : Convert.ToInt32(row["dialect"]);

                                //Dialects -> [0,2]= 2 Per Panel, [1] Enterprise = 1 
                                switch (dialect)
                                {
                                    case (int)ControllerDialect.DownloadDialect:
                                    case (int)ControllerDialect.AddOnDialect:
                                        usedDoors += 2;
                                        break;
                                    case (int)ControllerDialect.EnterpriseDialect:
                                        usedDoors++;
                                        break;
                                }
                            }

                            // Exceeding the licence raises HS003 'License Exceeded' through
                            // ProcessSingleEvent and sets StopService. With 5 doors used and 4
                            // licensed the driver stops; with 5 licensed it continues.
                            if (LicensedDoorCount < usedDoors)
                            {
                                UEventArgs evt = new UEventArgs
                                {
                                    EventTime = DateTime.Now,
                                    EventCode = "HS003",
                                    Data2 = "License Exceeded",
                                    Source = EventSource.Driver
                                };
                                ProcessSingleEvent(evt);
                                StopService = true;
                            }
                        }
                    }
                }
            }
            catch (Exception x)
            {
                // A failed check is only logged and leaves StopService unchanged. LastLicenseCheck
                // is stamped either way.
                Logger.Error(x);
            }
            LastLicenseCheck = DateTime.Now;
        }

        /// <summary>
        /// Installs a default NLog configuration, built in code, when no configuration is loaded.
        /// Any failure is only logged.
        /// </summary>
        protected virtual void CheckAppConfig()
        {
            try
            {
                // The config file path is the entry assembly's location plus .config.
                // GetEntryAssembly can return null when there is no managed entry point, and the
                // resulting exception lands in the catch.
                string exefile = Assembly.GetEntryAssembly().Location;
                string configFile = exefile + ".config";
                // The build's own exe.config (binding redirects) holds no nlog section: NLog then has no configuration.
                if (NLog.LogManager.Configuration == null)
                {
                    Logger.Warn("Config file {0} does not exist. Creating default one.", configFile);

                    StringBuilder builder = new StringBuilder();
                    builder.Append(@"<?xml version = ""1.0"" encoding = ""utf-8"" ?>");
                    builder.Append("\n\t<configuration>\n\t\t<configSections>\n\t\t\t");
                    builder.Append(@"<section name=""nlog"" type=""NLog.Config.ConfigSectionHandler, NLog""/>");
                    builder.Append("\n\t\t</configSections>\n\t\t<startup>\n\t\t\t");
                    builder.Append(@"<supportedRuntime version = ""v4.0"" sku = "".NETFramework,Version=v4.7.2""/>");
                    builder.Append("\n\t\t</startup>\n\t\t");
                    builder.Append(@"<nlog xmlns=""http://www.nlog-project.org/schemas/NLog.xsd"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">");
                    builder.Append("\n\t\t\t<targets>\n\t\t\t\t");
                    // The file target is named after the driver number and writes one file per
                    // day. It archives by size (102400000 bytes) and daily, using date and
                    // sequence numbering.
                    builder.Append(@"<target name=""{DriverNum}"" type=""File""  fileName=""..\logs\{DriverNum}-${date:format=yyyy-MM-dd}.log"" archiveAboveSize=""102400000"" archiveFileName=""..\logs\{DriverNum}-{#}.log"" archiveNumbering=""DateAndSequence"" archiveEvery=""Day"" archiveDateFormat=""yyyy-MM-dd""/>");
                    builder.Append("\n\t\t\t\t");
                    builder.Append(@"<target name=""console"" xsi:type=""Console"" />");
                    builder.Append("\n\t\t\t</targets>\n\t\t\t<rules>\n\t\t\t\t");
                    // Warnings and above go to the driver's file; Info and above go to the
                    // console.
                    builder.Append(@"<logger name = ""*"" minlevel = ""Warn"" writeTo = ""{DriverNum}""/>");
                    builder.Append("\n\t\t\t\t");
                    builder.Append(@"<logger name = ""*"" minlevel = ""Info"" writeTo = ""console""/>");
                    builder.Append("\n\t\t\t</rules>\n\t\t</nlog>\n\t</configuration>");

                    // The {DriverNum} placeholders become the driver number, and the relative logs
                    // folder becomes LocalPath\Logs with a trailing separator.
                    string configString = builder.ToString().Replace("{DriverNum}", DriverNumber.ToString()).Replace(@"..\logs\", Path.Combine(UConstants.LocalPath, "Logs") + Path.DirectorySeparatorChar);

                    Logger.Info("Basic Config : {0}", configString);
                    // The file is written only when absent, so an existing file is never
                    // overwritten. The generated configuration is applied in memory either way.
                    if (!File.Exists(configFile)) File.WriteAllText(configFile, configString);
                    NLog.LogManager.Configuration = NLog.Config.XmlLoggingConfiguration.CreateFromXmlString(configString);
                }
            }
            catch (Exception x)
            {
                Logger.Error(x);
            }
        }

        /// <summary>
        /// Reader event codes for which ProcessSingleEvent updates a person's last_used and
        /// last_reader. The array is static and mutable, so every service in the process shares it.
        /// </summary>
        protected static string[] PERSONNEL_UPDATE_LAST_USED =
        {
            "RO001",
            "RO002",
            "RO020",
            "RO021",
            "RO024",
            "RO025",
            "RO044",
            "RO045",
            "RO071",
            "RO077"
        };

        /// <summary>
        /// These limits are static, shared by every service in the process. The constructor
        /// overwrites MAX_TIMESCHEDULE and MAX_HOLIDAY from the Drivers row.
        /// </summary>
        protected static int NUM_INTEVALS { get; set; } = 12;
        protected static int MAX_CONTROLLERS { get; set; } = 255;
        protected static int MAX_ACL { get; set; } = 255;
        protected static int MAX_TIMESCHEDULE { get; set; } = 255;
        protected static int MAX_HOLIDAY { get; set; } = 255;

        /// <summary>
        /// This stays 0 until a constructor reads the licence. A licence check before then treats
        /// any used door as exceeding the licence.
        /// </summary>
        protected static int LicensedDoorCount { get; set; } = 0;
    }
}
