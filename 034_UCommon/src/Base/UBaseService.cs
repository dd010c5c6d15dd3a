/*
 * Base class for driver services. It sits between hardware controllers and a shared SQL Server or
 * MariaDB database. It turns controller events into state rows, event and alarm records, on-screen
 * notices and email command files, and turns queued commands into driver calls. The constructor
 * copies connection settings from UConstants, looks up this host's driver id and prepares local
 * folders and firewall rules. Events enter through HandleSingleEvent or HandleControllerEventList
 * and reach the subclass's ProcessSingleEvent; RecordEvent is the shared path to storage. Three
 * one-shot timers poll the controller_commands table, scan the command folder into
 * CommandFileQueue and drain that queue into ExecuteCommand. DriverId, the connection string and
 * the app-role flag are static, so every instance in the process shares them.
 */
using System.Collections.Concurrent;
using UCommon.Enum;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using IS2000_Library;
using NLog;
using NLog.Config;
using NLog.Targets;
using UCommon;

namespace UCommon.Base
{
    /// <summary>
    /// Subclasses supply the hardware side through the abstract members. The base keeps no open
    /// connection: each database method creates, opens and disposes its own connection, command and
    /// adapter inside using blocks.
    /// </summary>
    public abstract class UBaseService
    {
        /// <summary>
        /// Provider factory copied from UConstants in the constructor. Every helper builds its
        /// connection, command and adapter from it, so the same code serves both engines;
        /// statements that differ between them switch on DBType.
        /// </summary>
        protected DbProviderFactory DbFactory = null;

        /// <summary>
        /// Static and replaced by each constructor call, so all instances share the most recently
        /// created LibFunctions. It supplies resource strings, the event display output, firewall
        /// rule handling and the key routines used by DecryptPassword.
        /// </summary>
        protected static LibFunctions _functions = null;
        
        /// <summary>
        /// Matches a space only when an even number of double quotes follows it to the end of the
        /// string, which means the space lies outside any quoted part. Splitting a b c in quotes
        /// with d around it, such as a "b c" d, gives a, "b c" and d.
        /// </summary>
        protected static Regex REGEX_SPLITTER = new Regex("[ ](?=(?:[^\"]*\"[^\"]*\")*[^\"]*$)");
        /// <summary>
        /// Milliseconds each command timer waits before its first run after StartCommandWatcher.
        /// </summary>
        protected static readonly int TIMER_START_DELAY = 5000;
        
        /// <summary>
        /// Log type codes understood by Write_EventAlarm; DisplayInEventManager passes
        /// LOG_TYPE_DISPLAY.
        /// </summary>
        protected static readonly short LOG_TYPE_EVENT = 0;
        protected static readonly short LOG_TYPE_ALARM = 1;
        protected static readonly short LOG_TYPE_DISPLAY = 2;
        /// <summary>
        /// Static, so the id read by the latest constructor applies to every instance. It stays 0
        /// until a Drivers row is found. It is the first part of addresses such as 1950.2.T7, the
        /// name of the local data folder and the prefix filter on controller_commands.
        /// </summary>
        public static int DriverId { get; set; } = 0;
        
        /// <summary>
        /// Driver type number given to the constructor. It is compared with Drivers.Driver_Type as
        /// text and names both the executable in the firewall rules and the NLog target in
        /// ClearLogFiles.
        /// </summary>
        protected int DriverNumber { get; set; } = 0;
        
        /// <summary>
        /// Milliseconds between polls of controller_commands; the folder scan waits
        /// COMMANDFOLDER_POLL_DELAY between its runs instead.
        /// </summary>
        protected static readonly int DATABASE_POLL_DELAY = 100;
        protected static readonly int COMMANDFOLDER_POLL_DELAY = 250;

        public string DriverName { get; set; } = string.Empty;
        /// <summary>
        /// Application role name and password that SetAppRole passes to sp_setapprole when
        /// SqlAppRole is non-zero on SQL Server.
        /// </summary>
        protected string DBAppUsername { get; set; } = string.Empty;
        protected string DBAppPassword { get; set; } = string.Empty;

        /// <summary>
        /// A controller with an entry here has its queued events drained in order by one
        /// ProcessEventQueue task at a time. The events of any other controller are each processed
        /// on their own task.
        /// </summary>
        public Dictionary<uint, ControllerEventBuffer> EventBuffer { get; set; } = new Dictionary<uint, ControllerEventBuffer>();

        /// <summary>
        /// Set by EnsureDataDirectory to LocalPath\Data\Drivers\{DriverId}; empty before that call.
        /// </summary>
        protected string LocalDriverPath { get; set; } = string.Empty;        

        protected static string RegCode { get; set; } = string.Empty;
        protected static int SqlServer { get; set; } = 0;
        protected static int SqlAppRole { get; set; } = 0;
        protected static string DBConnString { get; set; } = string.Empty;
        /// <summary>
        /// Placeholder written in place of line breaks inside the email body, so the whole body
        /// stays on the single Body= line of the key=value command file.
        /// </summary>
        protected static readonly string VB_NEWLINE = "~vbcrlf~";
        protected abstract void LicenseCheck();

     

        /// <summary>
        /// The logger is fetched again on every access. Its name carries the concrete subclass's
        /// full type name after a fixed prefix, so each driver type logs under its own logger.
        /// </summary>
        protected ILogger Logger { get { return LogManager.GetLogger("DraroNex." + this.GetType().FullName); } }
        /// <summary>
        /// The queue and command-file trace lines go to the logger named Console rather than to the
        /// per-type logger.
        /// </summary>
        protected ILogger ConsoleLogger { get { return LogManager.GetLogger("Console"); } }
        protected string CommandFolderPath { get; set; } = string.Empty;
        protected DatabaseType DBType { get; set; } = DatabaseType.MariaDB;
        /// <summary>
        /// Set by the fin driver command. Once it is true, ProcessCommandFromDatabase stops
        /// re-arming its timer.
        /// </summary>
        public bool StopService { get; set; }
        protected int DBTimeout { get; set; }
        protected static DateTime LastLicenseCheck { get; set; } = DateTime.MinValue;

        /// <summary>
        /// Raised by OnDriverEventAvailable with this instance as sender.
        /// </summary>
        public event EventHandler DriverEventAvailable;
        public event EventHandler DriverStopEvent;
        /// <summary>
        /// Each timer pairs with its callback. StartCommandWatcher creates them with no period, and
        /// each callback re-arms only its own timer in a finally block, so a callback cannot
        /// overlap with its own previous run.
        /// </summary>
        protected TimerCallback DatabaseCommandWatcherCallback { get; set; }
        protected Timer DatabaseCommandWatcherTimer { get; set; }
        protected Timer CommandFolderWatcherTimer { get; set; }
        protected TimerCallback CommandFolderWatcherCallback { get; set; }
        protected TimerCallback FileCommandWatcherCallback { get; set; }
        protected Timer FileCommandWatcherTimer { get; set; }
        protected static FileSystemWatcher CommandWatcher { get; set; }
        /// <summary>
        /// Age in days past which ClearLogFiles deletes a file, judged by its last write time.
        /// </summary>
        protected readonly int NUM_LOG_DAYS = 7;


        /// <summary>
        /// Full paths of command files waiting for ProcessCommandFile. CommandCreated adds paths
        /// and skips one already present. Because the queue is concurrent, the folder timer can
        /// fill it while the file timer drains it.
        /// </summary>
        protected ConcurrentQueue<string> CommandFileQueue { get; set; } = new ConcurrentQueue<string>();

        /// <summary>
        /// Order matters here. Settings are copied from UConstants before the connection is opened,
        /// and DriverId must be read before EnsureDataDirectory builds its path from it. Any
        /// exception is logged, not thrown, so the instance exists with whatever was set before the
        /// failure. For example, a failed database open leaves DriverId unchanged and skips both
        /// the folder and the firewall setup.
        /// </summary>
        public UBaseService(int driverNumber, string driverName)
        {
            try
            {
                // Replacing the static instance here also changes what every other live instance
                // uses.
                _functions = new LibFunctions();
                _functions.init();
                DriverNumber = driverNumber;
                DriverName = driverName;
                // These copies, several of them static, are the only source of connection details
                // for every later database call in this class.
                DbFactory = UConstants.DbFactory;
                DBConnString = UConstants.DBConnString;
                DBAppUsername = UConstants.DBAppUsername;
                DBAppPassword = UConstants.DBAppPassword;
                SqlAppRole = UConstants.SqlAppRole;
                DBTimeout = UConstants.DBTimeout;
                DBType = UConstants.DBType;

                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbCmd.Connection = dbc;
                    dbc.Open();

                    // Must run before CommandText is set, because SetAppRole writes its own
                    // statement into CommandText and executes it on this command.
                    SetAppRole(dbCmd);

                    dbCmd.CommandText = "select * from Drivers where Computer_Name=@hostName AND Driver_Type=@driverType";
                    AddParameter(dbCmd, "@hostName", UConstants.HostName);
                    // The driver type is compared as text, so DriverNumber 12 is sent as the
                    // string 12.
                    AddParameter(dbCmd, "@driverType", DriverNumber.ToString());
                    // SingleRow asks the provider for at most one row; if several drivers match,
                    // only the first row read sets DriverId.
                    var rdr = dbCmd.ExecuteReader(CommandBehavior.SingleRow);
                    if (rdr.Read())
                    {
                        // A NULL Driver_Id passes null to Convert.ToInt32, which yields 0.
                        DriverId = Convert.ToInt32(rdr["Driver_Id"] == DBNull.Value ? null : rdr["Driver_Id"]);
                    }
                    else
                    {
                        // DriverId keeps its previous value here, 0 for the first instance, and
                        // the local folder is then built for that id.
                        Logger.Error($"Could not find the Driver in the Drivers [{DriverNumber}] table");
                    }
                    rdr.Close();
                }
                // Runs only after a successful lookup or a logged miss; an exception earlier in
                // the block skips both this call and the firewall setup.
                EnsureDataDirectory();
                InitFirewallRules();
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// The base versions only write a log line; no timer or watcher is started or stopped by
        /// them.
        /// </summary>
        public virtual void StartDriver()
        {
            Logger.Info("Starting {0} - Driver ID :[{1}]...", DriverName, DriverId);
        }

        public virtual void StopDriver()
        {
            Logger.Info("Stopping {0} - Driver ID :[{1}]...", DriverName, DriverId);
        }

        #region Abstract Methods

        /// <summary>
        /// Returning null makes HandleControllerEventList drop the notification without processing
        /// any event.
        /// </summary>
        protected abstract System.Collections.Concurrent.ConcurrentQueue<UEventArgs> GetControllerMessageQueue(uint controllerId);

        /// <summary>
        /// Called on thread-pool tasks from HandleSingleEvent, HandleControllerEventList and
        /// ProcessEventQueue, and synchronously from DriverStopMessage. An implementation can
        /// therefore run on several threads at once for controllers that have no EventBuffer entry.
        /// </summary>
        protected abstract void ProcessSingleEvent(UEventArgs msg);

        protected virtual void ExecuteEventTriggers(string eventCode, string address, bool logged)
        {
            
        }

        /// <summary>
        /// Receives the non-empty lines of one command file, or a one-item list holding the cmd
        /// column of one controller_commands row.
        /// </summary>
        protected abstract void ExecuteCommand(List<string> commandData);

        /// <summary>
        /// Reached through the pol driver command with the parsed id and a flag that is true only
        /// when the third token is exactly 1.
        /// </summary>
        protected abstract void PollController(uint controllerId, bool startPolling);

        #endregion Abstract Methods
        #region Initialization

        /// <summary>
        /// Directory.CreateDirectory also creates missing parent folders and does nothing for a
        /// folder that exists. With DriverId 1950 the root is {LocalPath}\Data\Drivers\1950, with
        /// CBuffer, Data, Status, Commands and Events beneath it.
        /// </summary>
        protected void EnsureDataDirectory()
        {
            LocalDriverPath = $@"{UConstants.LocalPath}\Data\Drivers\{DriverId}";

            if (!Directory.Exists(LocalDriverPath))
            {
                Directory.CreateDirectory(LocalDriverPath);
            }

            if (!Directory.Exists($@"{LocalDriverPath}\CBuffer"))
            {
                Directory.CreateDirectory($@"{LocalDriverPath}\CBuffer");
            }

            if (!Directory.Exists($@"{LocalDriverPath}\Data"))
            {
                Directory.CreateDirectory($@"{LocalDriverPath}\Data");
            }

            if (!Directory.Exists($@"{LocalDriverPath}\Status"))
            {
                Directory.CreateDirectory($@"{LocalDriverPath}\Status");
            }

            if (!Directory.Exists($@"{LocalDriverPath}\Commands"))
            {
                Directory.CreateDirectory($@"{LocalDriverPath}\Commands");
            }

            if (!Directory.Exists($@"{LocalDriverPath}\Events"))
            {
                Directory.CreateDirectory($@"{LocalDriverPath}\Events");
            }

            if (!Directory.Exists($@"{LocalDriverPath}\Status"))
            {
                Directory.CreateDirectory($@"{LocalDriverPath}\Status");
            }
        }

        /// <summary>
        /// Called by ProcessCommandFolder for each file not yet queued, with a null sender. It
        /// waits for the file to be free, trying an exclusive open up to 10 times 100 ms apart, so
        /// a file still being written can block the caller for about a second. A file still locked
        /// after the last try is not queued but stays on disk, so the next folder scan offers it
        /// again.
        /// </summary>
        protected void CommandCreated(object sender, FileSystemEventArgs e)
        {
            // A path queued twice would reach ProcessCommandFile after its file was already
            // deleted; there the failed readiness check would end that drain run early.
            if (CommandFileQueue.Contains(e.FullPath))
                return; // skip duplicates

            const int maxRetries = 10;
            for (int i = 0; i < maxRetries; i++)
            {
                if (IsFileReady(e.FullPath))
                {
                    bool matched = false;
                    int priority = -1;

                    // --- Check file extension ---
                    string ext = Path.GetExtension(e.FullPath).TrimStart('.');
                    switch (ext)
                    {
                        case "stp":
                            priority = 0;
                            matched = true;
                            break;

                        case "cm0":
                            priority = 1;
                            matched = true;
                            break;

                        case "cm1":
                            priority = 2;
                            matched = true;
                            break;

                        case "cm2":
                            priority = 3;
                            matched = true;
                            break;

                        default:
                            if (ext.StartsWith("cm")) // cmn
                            {
                                priority = 4;
                                matched = true;
                            }
                            break;
                    }

                    if (!matched)
                    {
                        string fileName = Path.GetFileName(e.FullPath);

                        if (fileName.Contains("IS_0_D"))
                            priority = 5;

                        if (fileName.Contains("cardformats"))
                            priority = 6;

                        if (fileName.Contains("IS_1_D"))
                            priority = 7;

                        if (fileName.Contains("IS_2_D"))
                            priority = 8;

                        if (fileName.Contains("IS_3_D"))
                            priority = 9;

                        if (fileName.Contains("IS_4_D"))
                            priority = 10;

                        if (fileName.Contains("_U"))
                            priority = 11;

                        // fallback if nothing matched
                        if (priority == -1)
                            priority = 11;
                    }

                    ConsoleLogger.Info($"Queuing File : {e.FullPath}  - Priority : {priority}");
                    // Paths join the end of the queue, and ProcessCommandFolder offers files
                    // oldest LastWriteTime first, so the files found in one scan are queued in
                    // write-time order.
                    CommandFileQueue.Enqueue(e.FullPath);
                    return; // done
                }

                // Thread.Sleep blocks the folder timer's thread-pool thread, and that timer is not
                // re-armed until the whole scan returns.
                Thread.Sleep(100); // small delay before retry
            }
        }

        /// <summary>
        /// Opening with FileShare.None succeeds only when no other handle is open, so a writer
        /// still holding the file causes an IOException and false. FileNotFoundException and
        /// DirectoryNotFoundException derive from IOException, so a missing file also gives false.
        /// Other exceptions, such as access denied, reach the caller.
        /// </summary>
        private bool IsFileReady(string path)
        {
            try
            {
                using (FileStream fs = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.None))
                {
                    return true;
                }
            }
            catch (IOException)
            {
                return false; // file still in use
            }
        }

        /// <summary>
        /// Builds an HS002 event whose ControllerID holds the driver id and processes it
        /// synchronously on the caller's thread. When the fin command calls it, it therefore
        /// finishes before StopService is set. In UpdateStatus, HS002 sets the driver and its
        /// controllers to status 0.
        /// </summary>
        protected void DriverStopMessage()
        {
            var stopEvent = new UEventArgs();
            stopEvent.EventCode = "HS002";
            stopEvent.Source = EventSource.Driver;
            stopEvent.EventTime = DateTime.Now;
            stopEvent.ControllerID = (uint)DriverId;
            ProcessSingleEvent(stopEvent);
        }

        /// <summary>
        /// Each event gets its own thread-pool task and the call returns at once, so two events can
        /// be processed concurrently or in either order. An argument that is not a UEventArgs
        /// becomes null and is passed on as null.
        /// </summary>
        protected virtual void HandleSingleEvent(object o, EventArgs messageArgs)
        {
            var msg = messageArgs as UEventArgs;
            Task.Run(() => ProcessSingleEvent(msg));
        }

        /// <summary>
        /// All three timers fire once after TIMER_START_DELAY and have no period. Each callback
        /// re-arms only its own timer: 100 ms for the database poll, 250 ms for the folder scan and
        /// 1000 ms for the file queue.
        /// </summary>
        protected virtual void StartCommandWatcher()
        {
            DatabaseCommandWatcherCallback = new TimerCallback(ProcessCommandFromDatabase);
            DatabaseCommandWatcherTimer = new Timer(DatabaseCommandWatcherCallback, null, TIMER_START_DELAY, Timeout.Infinite);
            CommandFolderWatcherCallback = new TimerCallback(ProcessCommandFolder);
            CommandFolderWatcherTimer = new Timer(CommandFolderWatcherCallback, null, TIMER_START_DELAY, Timeout.Infinite);
            FileCommandWatcherCallback = new TimerCallback(ProcessCommandFile);
            FileCommandWatcherTimer = new Timer(FileCommandWatcherCallback, null, TIMER_START_DELAY, Timeout.Infinite);
        }

        /// <summary>
        /// The Processing event serves as a busy flag. WaitOne(1) returns true at once when it is
        /// set, meaning a drain task is running; otherwise it waits up to 1 ms and returns false.
        /// Only when the flag is clear and the queue has items is it set and a ProcessEventQueue
        /// task started; that task clears it when done. For example, with 3 queued events and no
        /// drain running, one task dequeues all 3 in order.
        /// </summary>
        protected virtual void HandleControllerEventList(object o, EventArgs messageArgs)
        {
            var msg = messageArgs as UEventArgs;
            var controllerId = msg.ControllerID;
            // The GUID only ties together the trace lines of this call and of the drain task it
            // starts.
            var tGuid = Guid.NewGuid().ToString();
            try
            {
                // A controller registered in EventBuffer gets ordered draining; an event from any
                // other controller is processed on its own task, as in HandleSingleEvent.
                if (EventBuffer.ContainsKey(msg.ControllerID))
                {
                    var ceb = EventBuffer[controllerId];
                    var messageQueue = GetControllerMessageQueue(controllerId);
                    if (messageQueue == null)
                    {
                        return;
                    }

                    if (!ceb.Processing.WaitOne(1) && messageQueue.Count > 0)
                    {
                        ConsoleLogger.Trace($"Controller {controllerId} - GUID : [{tGuid}] - Setting Event Processing ManualResetEvent");
                        // The flag is set before the task is queued, so a notification arriving
                        // meanwhile sees a running drain and does not start a second one.
                        ceb.Processing.Set();
                        ConsoleLogger.Trace($"Controller {controllerId} - GUID : [{tGuid}] - Detected no process running and there is a message queue of : {messageQueue.Count} messages. Queueing task.");
                        Task.Run(() => ProcessEventQueue(ceb, messageQueue, tGuid));
                    }
                    else
                    {
                        ConsoleLogger.Trace($"Controller {controllerId} - GUID : [{tGuid}] - EventBuffer already processing... Exiting HandleEvent(...)");
                    }
                }
                else
                {
                    ConsoleLogger.Trace($"Controller {controllerId} - GUID : [{tGuid}] - Processing Single Event {msg.EventCode}");
                    Task.Run(() => ProcessSingleEvent(msg));
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Drains until TryDequeue finds the queue empty, so events added while it runs are handled
        /// in the same pass. An exception from ProcessSingleEvent is logged and ends the pass,
        /// which leaves later events queued until the next notification. The finally clears
        /// Processing in every case so a new drain can start.
        /// </summary>
        protected virtual void ProcessEventQueue(ControllerEventBuffer ceb, ConcurrentQueue<UEventArgs> messageQueue, string tGuid)
        {
            try
            {
                ConsoleLogger.Trace($"Controller {ceb.ControllerId} - GUID : [{tGuid}] - Starting to process event buffer.");
                while (messageQueue.TryDequeue(out var evt))
                {
                    ConsoleLogger.Trace($"Controller {ceb.ControllerId} - GUID : [{tGuid}] - Event to process : [{evt.EventCode}]. Remaining Queue Count : [{messageQueue.Count}] EventId:[{evt.EventID}]");
                    ProcessSingleEvent(evt);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                ceb.Processing.Reset();
                ConsoleLogger.Trace($"Controller {ceb.ControllerId} - GUID : [{tGuid}] - Completed processing event buffer. Resetting ManualResetEvent");
            }
        }

        #endregion Initialization
        #region Base Event Code Handlers

        /// <summary>
        /// Turns TS001 and TS002 into a states_ts write through UpdateStatus with state 0 or 1;
        /// other codes do nothing. The address is the driver, the controller and T plus the device,
        /// so DriverId 1950, controller 2 and device 7 give 1950.2.T7. The base returns false for
        /// every code.
        /// </summary>
        protected virtual bool ExeucteSpecialEventProcessing(UEventArgs evt)
        {
            var logged = false;

            try
            {
                var evtCode = evt.EventCode;

                switch (evtCode)
                {
                    case "TS001":
                        var tAddr = $"{DriverId}.{evt.ControllerID}.T{evt.DeviceID}";
                        UpdateStatus(tAddr, "TSUPDATE", evt.EventTime, 0);
                        break;
                    case "TS002":
                        var tAddr2 = $"{DriverId}.{evt.ControllerID}.T{evt.DeviceID}";
                        UpdateStatus(tAddr2, "TSUPDATE", evt.EventTime, 1);
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return logged;
        }

        protected virtual void ExecutePostEventProcessing(UEventArgs evt, bool logged)
        {
            
        }
        /// <summary>
        /// Maps an event code to a numeric state and writes it. The SE100, HS, PO and TSUPDATE
        /// codes run their own statements inside the switch. Every case except SE100 and the
        /// default leaves bResetTable true, so after the switch the state is also upserted into
        /// states for the address. Unknown codes write nothing. Each statement opens its own
        /// connection. Errors in the HS, PO and TSUPDATE blocks are logged, and the final upsert
        /// still runs.
        /// </summary>
        protected virtual void UpdateStatus(string address, string eventCode, DateTime evtTime, uint dStatus = 0)
        {
            Logger.Trace("UpdateStatus : {0}", eventCode);
            var sqlText = string.Empty;
            // -1 reaches the final upsert for a case that never assigns status, which among these
            // cases is TSUPDATE.
            var status = -1;
            var bResetTable = true;
            
            switch (eventCode)
            {
                // SE100 writes state 1 with no timestamp check, replacing a row even when its
                // last_updated is newer, and then skips the final upsert. This block has no
                // try/catch, so a database error here propagates to the caller.
                case "SE100":
                    status = 1;
                    bResetTable = false;
                    using (var dbc = DbFactory.CreateConnection())
                    using (var dbCmd = DbFactory.CreateCommand())
                    using (var dbAdapter = DbFactory.CreateDataAdapter())
                    {
                        dbc.ConnectionString = DBConnString;
                        dbc.Open();
                        dbCmd.Connection = dbc;

                        SetAppRole(dbCmd);

                        var dt = evtTime.ToString(UConstants.DATE_FORMAT_STRING);
                        switch (DBType)
                        {
                            case DatabaseType.SqlServer:
                                sqlText = @"IF EXISTS(SELECT * from dbo.states WHERE ADDRESS=@address)
									update dbo.states set STATE=@status,Last_Updated=@lastUpdated WHERE address=@address
								ELSE
									INSERT INTO states(address, state, Last_Updated) VALUES(@address,@status,@lastUpdated);";
                                break;
                            // ON DUPLICATE KEY takes its update path only when a unique or primary
                            // key on states covers address; otherwise the statement inserts a new
                            // row.
                            case DatabaseType.MariaDB:
                                sqlText = @"INSERT INTO states(address, state, Last_Updated) VALUES(@address,@status,@lastUpdated) 
									ON DUPLICATE KEY UPDATE 
										address=@address, state=@status, last_updated=@lastUpdated;";
                                break;
                        }

                        AddParameter(dbCmd, "@address", address);
                        AddParameter(dbCmd, "@status", status);
                        AddParameter(dbCmd, "@lastUpdated", evtTime);
                        dbCmd.CommandText = sqlText;
                        dbCmd.ExecuteNonQuery();
                    }

                    break;
                // HS001 and HS901 set the Drivers status to 1, so address must hold the driver id
                // for the row to match, as UpdateDriverTime passes it. The final upsert then also
                // stores state 1 under the same address.
                case "HS001":
                case "HS901":
                    status = 1;
                    try
                    {
                        using (var dbc = DbFactory.CreateConnection())
                        using (var dbCmd = DbFactory.CreateCommand())
                        using (var dbAdapter = DbFactory.CreateDataAdapter())
                        {
                            dbc.ConnectionString = DBConnString;
                            dbc.Open();
                            dbCmd.Connection = dbc;
                            SetAppRole(dbCmd);
                            dbCmd.CommandText = "UPDATE DRIVERS SET status = @status WHERE driver_id = @address";
                            AddParameter(dbCmd, "@status", status);
                            AddParameter(dbCmd, "@address", address);
                            dbCmd.ExecuteNonQuery();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }

                    break;
                case "HS002":
                    status = 0;
                    try
                    {
                        using (var dbc = DbFactory.CreateConnection())
                        using (var dbCmd = DbFactory.CreateCommand())
                        using (var dbAdapter = DbFactory.CreateDataAdapter())
                        {
                            dbc.ConnectionString = DBConnString;
                            dbc.Open();
                            dbCmd.Connection = dbc;

                            SetAppRole(dbCmd);

                            // Both statements run on the same command, so one parameter set serves
                            // them; parameters added here stay on the command for the second
                            // statement.
                            AddParameter(dbCmd, "@status", status);
                            AddParameter(dbCmd, "@address", address);
                            // The driver's controllers are "<driver>.<controller>", e.g. 1950.1 for driver 1950.
                            AddParameter(dbCmd, "@controllers", address + ".%");
                            dbCmd.CommandText = "UPDATE DRIVERS SET status = @status WHERE driver_id = @address";
                            dbCmd.ExecuteNonQuery();
                            dbCmd.CommandText = "UPDATE CONTROLLERS SET cstatus = @status WHERE ADDRESS LIKE @controllers";
                            dbCmd.ExecuteNonQuery();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }

                    break;
                // HS003 performs the same two writes as HS002, setting the driver and its
                // controllers to 0.
                case "HS003":
                    status = 0;
                    try
                    {
                        using (var dbc = DbFactory.CreateConnection())
                        using (var dbCmd = DbFactory.CreateCommand())
                        using (var dbAdapter = DbFactory.CreateDataAdapter())
                        {
                            dbc.ConnectionString = DBConnString;
                            dbc.Open();
                            dbCmd.Connection = dbc;

                            SetAppRole(dbCmd);
                            AddParameter(dbCmd, "@status", status);
                            AddParameter(dbCmd, "@address", address);
                            // The driver's controllers are "<driver>.<controller>", e.g. 1950.1 for driver 1950.
                            AddParameter(dbCmd, "@controllers", address + ".%");
                            dbCmd.CommandText = "UPDATE DRIVERS SET status = @status WHERE driver_id = @address";
                            dbCmd.ExecuteNonQuery();
                            dbCmd.CommandText = "UPDATE CONTROLLERS SET cstatus = @status WHERE ADDRESS LIKE @controllers";
                            dbCmd.ExecuteNonQuery();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }

                    break;
                /* HADRWARE STATE EVENTS - START */
                case "DO001":
                case "DO002":
                case "DO003":
                case "DO004":
                case "DO099":
                    status = (int)dStatus;
                    break;
                case "DO101":
                case "DO102":
                case "DO103":
                case "DO104":
                case "DO199":
                    status = (int)dStatus;
                    break;
                // PO001 sets the controller online (cstatus 1) by exact address; the final upsert
                // then stores state 1 for it.
                case "PO001":
                    status = 1;
                    try
                    {
                        using (var dbc = DbFactory.CreateConnection())
                        using (var dbCmd = DbFactory.CreateCommand())
                        using (var dbAdapter = DbFactory.CreateDataAdapter())
                        {
                            dbc.ConnectionString = DBConnString;
                            dbc.Open();
                            dbCmd.Connection = dbc;

                            SetAppRole(dbCmd);

                            dbCmd.CommandText = "UPDATE CONTROLLERS SET cstatus = @status WHERE address = @address";
                            AddParameter(dbCmd, "@status", status);
                            AddParameter(dbCmd, "@address", address);
                            dbCmd.ExecuteNonQuery();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }

                    break;
                // PO002 and PO003 set the controller offline and reset every state row beneath it
                // to 0, with UConstants.SqlMinDateTime as last_updated; for controller 1950.2 the
                // pattern is 1950.2.%. That old timestamp lets any later event pass the newer-than
                // check of the final upsert. The controller's own row then gets state 0 through
                // that upsert.
                case "PO002":
                case "PO003":
                    status = 0;
                    try
                    {
                        using (var dbc = DbFactory.CreateConnection())
                        using (var dbCmd = DbFactory.CreateCommand())
                        using (var dbAdapter = DbFactory.CreateDataAdapter())
                        {
                            dbc.ConnectionString = DBConnString;
                            dbc.Open();
                            dbCmd.Connection = dbc;

                            SetAppRole(dbCmd);

                            AddParameter(dbCmd, "@status", status);
                            AddParameter(dbCmd, "@address", address);
                            AddParameter(dbCmd, "@addressPattern", address + ".%");
                            sqlText = "UPDATE CONTROLLERS SET cstatus = @status WHERE address = @address";
                            dbCmd.CommandText = sqlText;
                            dbCmd.ExecuteNonQuery();
                            dbCmd.CommandText = "UPDATE STATES SET state = 0, last_updated='" + UConstants.SqlMinDateTime + "' WHERE address like @addressPattern";
                            dbCmd.ExecuteNonQuery();


                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }

                    break;
                // II001 is stored as state 100.
                case "II001": //IITimer timed out should trigger event
                    status = 100;
                    break;
                // IO, OO and RI codes map to fixed states: the off codes to 0, the on codes to 1,
                // and IO003 to IO007 to 7. Each RI0nn and RI9nn code maps to the number in its
                // last two digits, so RI005 and RI905 both store 5.
                case "IO001":
                case "IO011":
                case "IO031":
                case "IO043": //Output Off
                    status = 0;
                    break;
                case "IO002":
                case "IO008":
                case "IO009":
                case "IO012":
                case "IO032":
                case "IO044":
                case "IO046":
                case "IO047": //Output On
                    status = 1;
                    break;

                case "IO003":
                case "IO004":
                case "IO005":
                case "IO006":
                case "IO007": //Output Forced ON
                    status = 7;
                    break;

                // SE200 to SE301 store dStatus, as the DO codes do.
                case "SE200": //Door Open
                case "SE201":
                case "SE300":
                case "SE301":
                    status = (int)dStatus;
                    break;


                case "OO001":
                case "OO003":
                case "OO007":
                case "OO009":
                case "OO012":
                    status = 0;
                    break;

                case "OO002":
                case "OO004":
                case "OO005":
                case "OO013":
                    status = 1;
                    break;
                case "OO006":
                    status = 0;
                    break;

                case "RI001":
                case "RI901":
                    status = 1;
                    break;
                case "RI002":
                case "RI902":
                    status = 2;
                    break;
                case "RI003":
                case "RI903":
                    status = 3;
                    break;
                case "RI004":
                case "RI904":
                    status = 4;
                    break;
                case "RI005":
                case "RI905":
                    status = 5;
                    break;
                case "RI006":
                case "RI906":
                    status = 6;
                    break;
                case "RI007":
                case "RI907":
                    status = 7;
                    break;
                case "RI008":
                case "RI908":
                    status = 8;
                    break;
                case "RI009":
                case "RI909":
                    status = 9;
                    break;
                case "RI010":
                case "RI910":
                    status = 10;
                    break;
                case "RI011":
                case "RI911":
                    status = 11;
                    break;
                case "RI012":
                case "RI912":
                    status = 12;
                    break;
                case "RI013":
                case "RI913":
                    status = 13;
                    break;
                case "RI014":
                case "RI914":
                    status = 14;
                    break;
                case "RI015":
                case "RI915":
                    status = 15;
                    break;
                case "RI016":
                case "RI916":
                    status = 16;
                    break;
                case "RI017":
                case "RI917":
                    status = 17;
                    break;
                case "RI018":
                case "RI918":
                    status = 18;
                    break;
                /* HADRWARE STATE EVENTS - END */

                case "TSUPDATE":
                    // TSUPDATE writes dStatus as text to states_ts, stamped with the current clock
                    // time rather than evtTime. It updates when a row for the address exists and
                    // inserts otherwise. bResetTable stays true and status stays -1, so the final
                    // upsert also writes -1 for this address into states.
                    try
                    {
                        using (var dbc = DbFactory.CreateConnection())
                        using (var dbCmd = DbFactory.CreateCommand())
                        using (var dbAdapter = DbFactory.CreateDataAdapter())
                        {
                            dbc.ConnectionString = DBConnString;
                            dbc.Open();
                            dbCmd.Connection = dbc;

                            SetAppRole(dbCmd);
                            AddParameter(dbCmd, "@address", address);
                            dbCmd.CommandText = "SELECT COUNT(*) FROM states_ts WHERE address = @address;";
                            var count = Convert.ToInt32(dbCmd.ExecuteScalar());
                            // These two parameters are added after the count query has already
                            // run; only the update or insert that follows uses them.
                            AddParameter(dbCmd, "@state", dStatus.ToString());
                            AddParameter(dbCmd, "@lastUpdated", DateTime.Now);
                            if (count > 0)
                            {
                                dbCmd.CommandText = "UPDATE states_ts SET state = @state, last_updated = @lastUpdated WHERE address = @address;";
                            }
                            else
                            {
                                dbCmd.CommandText = "INSERT INTO states_ts (address, state, last_updated) VALUES (@address, @state, @lastUpdated);";
                            }
                            dbCmd.ExecuteNonQuery();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex);
                    }
                    break;
                // UPDATE stores whatever dStatus holds.
                case "UPDATE":
                    status = (int)dStatus;
                    break;
                // Unknown codes, for example CE001, leave the tables untouched.
                default:
                    bResetTable = false;
                    break;
            }

            if (!bResetTable)
            {
                return;
            }

            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;

                    SetAppRole(dbCmd);
                    var dt = evtTime.ToString(UConstants.DATE_FORMAT_STRING);
                    switch (DBType)
                    {
                        // The SQL Server branch updates only when the stored row is older or has
                        // no timestamp, and inserts when no row exists; a stored newer row is left
                        // untouched. For example, a row stored at 10:00:05 is kept when an event
                        // stamped 10:00:03 arrives late.
                        case DatabaseType.SqlServer:
                            sqlText = @"IF EXISTS(SELECT * from dbo.states WHERE ADDRESS=@address)
									update dbo.states set STATE=@status,Last_Updated=@lastUpdated WHERE address=@address AND (last_updated < @lastUpdated OR last_updated is NULL)
								ELSE
									INSERT INTO states(address, state, Last_Updated) VALUES(@address,@status,@lastUpdated);";
                            break;
                        case DatabaseType.MariaDB:
                            // state is assigned before last_updated, so both IF tests compare
                            // against the stored timestamp. MariaDB applies these assignments left
                            // to right, so swapping them would make the state test see the new
                            // time and always fail.
                            sqlText = @"INSERT INTO states(address, state, Last_Updated) VALUES(@address,@status,@lastUpdated) 
									ON DUPLICATE KEY UPDATE 
										address=@address, state=IF(last_updated < @lastUpdated OR last_updated IS NULL, @status, state), last_updated=IF(last_updated < @lastUpdated OR last_updated IS NULL, @lastUpdated, last_updated);";
                            break;
                    }

                    AddParameter(dbCmd, "@address", address);
                    AddParameter(dbCmd, "@status", status);
                    AddParameter(dbCmd, "@lastUpdated", evtTime);
                    dbCmd.CommandText = sqlText;
                    dbCmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        #endregion Base Event Code Handlers
        #region Event Handling Methods

        /// <summary>
        /// Shared path from an event to storage. The event's configured Log_Type, from
        /// GetEventInformation, picks which of event log, alarm and display run. The state is
        /// updated whatever the type, and an email goes out when the configuration holds an
        /// address. Returns false when a selected event or alarm insert failed; the display and
        /// email steps do not affect the result.
        /// </summary>
        protected bool RecordEvent(UEventArgs msg, string fullAddress, string addressDescription, string device, string name, double controllerGroup, string controllerGroupName, int personnelId, string deviceType)
        {
            var success = true;
            var mail = string.Empty;
            var alarmMessage = string.Empty;

            var logType = 0;

            // Resolved here for the email subject and body; LogEvent and LogAlarm each resolve it
            // again for their rows.
            var evtDescResource = GetEventDescription(msg.EventCode);

            EventLogLevel evtLoggingDisposition = EventLogLevel.LOG | EventLogLevel.DISPLAY;

            #region retrieve event config
            // With no event_descriptions row, evtInfo is null and logType stays 0, which below
            // means no log, alarm or display; the state update still happens. A NULL Log_Type
            // makes Convert.ToInt32 throw, and that exception leaves RecordEvent.
            DataRow evtInfo = GetEventInformation(msg.EventCode, fullAddress);
            if (evtInfo != null)
            {
                alarmMessage = evtInfo.IsNull("Alarm_Message") ? string.Empty : (string)evtInfo["Alarm_Message"];
                mail = evtInfo.IsNull("Email") ? string.Empty : (string)evtInfo["Email"];
                logType = Convert.ToInt32(evtInfo["Log_Type"]);
            }
            #endregion retrieve event config

            #region set event logging disposition
            // 101 and 103 give log and display, 102 log only, 0 nothing, 1 to 99 log and alarm,
            // and 111 to 208 all three. 999 and any other value, such as 100, 104 to 110 or 209
            // and up, keep the default of log and display. So a Log_Type of 50 writes an event row
            // and an alarm row but shows nothing.
            switch (logType)
            {
                case 101:
                    evtLoggingDisposition = EventLogLevel.LOG | EventLogLevel.DISPLAY;
                    break;
                case 102:
                    evtLoggingDisposition = EventLogLevel.LOG;
                    break;
                case 103:
                    evtLoggingDisposition = EventLogLevel.LOG | EventLogLevel.DISPLAY;
                    break;
                case 999:
                    break;
                default:
                    if (logType == 0)
                    {
                        evtLoggingDisposition = EventLogLevel.NONE;
                    }
                    else if ((logType > 0) && (logType < 100))
                    {
                        evtLoggingDisposition = EventLogLevel.LOG | EventLogLevel.ALARM;
                    }
                    else if ((logType > 110) && (logType < 209))
                    {
                        evtLoggingDisposition = EventLogLevel.LOG | EventLogLevel.DISPLAY | EventLogLevel.ALARM;
                    }
                    break;
            }
            #endregion set event logging disposition

            #region update status
            // DeviceID is passed as dStatus, so codes that store dStatus, such as the DO and SE200
            // groups, record that field.
            UpdateStatus(fullAddress, msg.EventCode, msg.EventTime, msg.DeviceID);
            #endregion update status

            #region event logging
            if (evtLoggingDisposition.HasFlag(EventLogLevel.LOG))
            {
                // &= lets either insert failure turn the result false while both inserts still
                // run.
                success &= LogEvent(msg, fullAddress, addressDescription, device, name, controllerGroup, personnelId, logType);
            }
            #endregion event logging


            #region alarm logging
            if (evtLoggingDisposition.HasFlag(EventLogLevel.ALARM))
            {
                success &= LogAlarm(msg, fullAddress, addressDescription, device, name, controllerGroup, deviceType, logType);
            }
            #endregion alarm logging

            #region Event Manager and Alarm Popup Display
            if (evtLoggingDisposition.HasFlag(EventLogLevel.DISPLAY))
            {
                DisplayInEventManager(msg, fullAddress, addressDescription, name, controllerGroup);
            }
            #endregion Event Manager and Alarm Popup Display

            #region Send Notification
            // mail comes from the Email column, possibly replaced by a device-specific row; an
            // empty or NULL value sends nothing.
            if (!string.IsNullOrEmpty(mail))
            {
                SendNotification(msg, mail, fullAddress, controllerGroup, addressDescription, evtDescResource, alarmMessage, controllerGroupName);
            }
            #endregion Send Notification


            return success;
        }

        /// <summary>
        /// Logs the event to the events table in SQL
        /// </summary>
        protected bool LogEvent(UEventArgs msg, string fullAddress, string addressDescription, string device, string name, double controllerGroup, int personnelId = 0, int logType = 0)
        {
            var success = false;
            Logger.Debug($"LogEvent: - Time : {msg.EventTime}; Controller :{msg.ControllerID}; Subcontroller : {msg.SubControllerID}; Device : {msg.DeviceID}; EventCode :{msg.EventCode}; Data2 :{msg.Data2}");

            // The date is stored as yyyyMMdd text. The time is stored both as HH:mm:ss text and as
            // a number with hours and minutes as HHMM and seconds as hundredths, so 14:05:30 gives
            // 1405.3.
            var eventDate = msg.EventTime.ToString("yyyyMMdd");
            var actEventTime = msg.EventTime.ToString("HH:mm:ss");
            var eventTimeInt = ((msg.EventTime.Hour * 100) + msg.EventTime.Minute) + (msg.EventTime.Second / 100f);
            var evtDescResource = GetEventDescription(msg.EventCode);
            var evtInsertCmd = string.Empty;
            // The three statements differ only in SQL Server's bracketed region_id and date
            // identifiers, and each writes group_id as 0.
            switch (DBType)
            {
                case DatabaseType.SqlServer:
                    evtInsertCmd = "INSERT INTO events ([region_id], [date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, group_id, pid) VALUES(@controllerGroup, @eventDate, @evtTimeInt, @eventTime, @fullAddress, @addressDescription, @device, @evtCode, @evtDesc, @nameP, @data2, @logType, 0, @pid)";
                    break;
                case DatabaseType.MariaDB:
                    evtInsertCmd = "INSERT INTO events (region_id, date, time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, group_id, pid) VALUES (@controllerGroup, @eventDate, @evtTimeInt, @eventTime, @fullAddress, @addressDescription, @device, @evtCode, @evtDesc, @nameP, @data2, @logType, 0, @pid)";
                    break;
                default:
                    evtInsertCmd = "INSERT INTO events (region_id,date, time_num, time_string, address, address_description, device, event_id, event_description, name, data2, log_type, group_id, pid) VALUES (@controllerGroup, @eventDate, @evtTimeInt, @eventTime, @fullAddress, @addressDescription, @device, @evtCode, @evtDesc, @nameP, @data2, @logType, 0, @pid)";
                    break;
            }
            using (var dbc = DbFactory.CreateConnection())
            using (var dbCmd = DbFactory.CreateCommand())
            {
                try 
                {
                    dbc.ConnectionString = DBConnString;
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;
                    dbCmd.CommandText = evtInsertCmd;

                    dbc.Open();
                    SetAppRole(dbCmd);

                    var regionIdParam = dbCmd.CreateParameter();
                    regionIdParam.ParameterName = "@controllerGroup";
                    regionIdParam.Value = controllerGroup;
                    dbCmd.Parameters.Add(regionIdParam);

                    var eventDateParam = dbCmd.CreateParameter();
                    eventDateParam.ParameterName = "@eventDate";
                    eventDateParam.Value = eventDate;
                    dbCmd.Parameters.Add(eventDateParam);

                    var evtTimeIntParam = dbCmd.CreateParameter();
                    evtTimeIntParam.ParameterName = "@evtTimeInt";
                    evtTimeIntParam.Value = eventTimeInt;
                    dbCmd.Parameters.Add(evtTimeIntParam);

                    var eventTimeParam = dbCmd.CreateParameter();
                    eventTimeParam.ParameterName = "@eventTime";
                    eventTimeParam.Value = actEventTime;
                    dbCmd.Parameters.Add(eventTimeParam);

                    var addressParam = dbCmd.CreateParameter();
                    addressParam.ParameterName= "@fullAddress";
                    addressParam.Value = fullAddress;
                    dbCmd.Parameters.Add(addressParam);

                    var addressDescParam = dbCmd.CreateParameter();
                    addressDescParam.ParameterName= "@addressDescription";
                    addressDescParam.Value = addressDescription;
                    dbCmd.Parameters.Add(addressDescParam);

                    var deviceParam= dbCmd.CreateParameter();
                    deviceParam.ParameterName = "@device";
                    deviceParam.Value = device;
                    dbCmd.Parameters.Add(deviceParam);
                    
                    var evtCodeParam = dbCmd.CreateParameter();
                    evtCodeParam.ParameterName = "@evtCode";
                    evtCodeParam.Value = msg.EventCode;
                    dbCmd.Parameters.Add(evtCodeParam);

                    var evtDescParam= dbCmd.CreateParameter();
                    evtDescParam.ParameterName = "@evtDesc";
                    evtDescParam.Value = evtDescResource;
                    dbCmd.Parameters.Add(evtDescParam);

                    var nameParam = dbCmd.CreateParameter();
                    nameParam.ParameterName ="nameP";
                    nameParam.Value = name;
                    dbCmd.Parameters.Add(nameParam);

                    var d2Param = dbCmd.CreateParameter();
                    d2Param.ParameterName = "@data2";
                    d2Param.Value = msg.Data2;
                    dbCmd.Parameters.Add(d2Param);

                    var logTypeParam = dbCmd.CreateParameter();
                    logTypeParam.ParameterName = "@logType";
                    logTypeParam.Value = logType;
                    dbCmd.Parameters.Add(logTypeParam);

                    var prsnlId = dbCmd.CreateParameter();
                    prsnlId.ParameterName = "@pid";
                    prsnlId.Value = personnelId;
                    dbCmd.Parameters.Add(prsnlId);

                    // Needed because SetAppRole, called after the first assignment, replaces
                    // CommandText with its own statement when an application role is in use.
                    dbCmd.CommandText = evtInsertCmd;
                    dbCmd.ExecuteNonQuery();
                    success = true;
                }
                catch (Exception ex)
                {
                    // A failure is logged with the statement text, not the values, and reported
                    // through the false return.
                    Logger.Error($"LogEvent - Could not write to db :[{evtInsertCmd}]");
                    Logger.Error(ex);
                }
            }
            return success;
        }

        /// <summary>
        /// Logs the alarm to the alarms table in SQL
        /// </summary>
        protected bool LogAlarm(UEventArgs msg, string fullAddress, string addressDescription, string device, string name, double controllerGroup, string deviceType, int logType = 0)
        {
            var success = false;
            Logger.Debug($"LogAlarm: - Time : {msg.EventTime}; Controller :{msg.ControllerID}; Subcontroller : {msg.SubControllerID}; Device : {msg.DeviceID}; EventCode :{msg.EventCode}; Data2 :{msg.Data2}");
            var eventDate = msg.EventTime.ToString("yyyyMMdd");
            var actEventTime = msg.EventTime.ToString("HH:mm:ss");
            var eventTimeInt = ((msg.EventTime.Hour * 100) + msg.EventTime.Minute) + (msg.EventTime.Second / 100f);
            var evtDescResource = GetEventDescription(msg.EventCode);
            var alarmInsertText = string.Empty;

            // Each alarm row starts with status Active and alarmcount 1, and its priority column
            // holds the log type.
            switch (DBType)
            {
                case DatabaseType.SqlServer:
                    alarmInsertText = "INSERT INTO alarms ([region_id], [date], time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status, priority, alarmcount) VALUES (@controllerGroup, @eventDate, @eventTimeInt, @eventTime, @fullAddress, @addressDescription, @device, @evtCode, @evtDesc, @nameP, @data2, @devType, 'Active', @logType, 1)";
                    break;
                case DatabaseType.MariaDB:
                    alarmInsertText = "INSERT INTO alarms (region_id, date, time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status, priority, alarmcount) VALUES (@controllerGroup, @eventDate, @eventTimeInt, @eventTime, @fullAddress, @addressDescription, @device, @evtCode, @evtDesc, @nameP, @data2, @devType, 'Active', @logType, 1)";
                    break;
                default:
                    alarmInsertText = "INSERT INTO alarms (region_id, date, time_num, time_string, address, address_description, device, event_id, event_description, name, data2, device_type,status, priority, alarmcount) VALUES (@controllerGroup, @eventDate, @eventTimeInt, @eventTime, @fullAddress, @addressDescription, @device, @evtCode, @evtDesc, @nameP, @data2, @devType, 'Active', @logType, 1)";
                    break;
            }
            using (var dbc = DbFactory.CreateConnection())
            using (var dbCmd = DbFactory.CreateCommand())
            {
                try
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;
                    SetAppRole(dbCmd);

                    // Set after SetAppRole, because that call overwrites CommandText.
                    dbCmd.CommandText = alarmInsertText;

                    var regionIdParam = dbCmd.CreateParameter();
                    regionIdParam.ParameterName = "@controllerGroup";
                    regionIdParam.Value = controllerGroup;
                    dbCmd.Parameters.Add(regionIdParam);

                    var eventDateParam = dbCmd.CreateParameter();
                    eventDateParam.ParameterName = "@eventDate";
                    eventDateParam.Value = eventDate;
                    dbCmd.Parameters.Add(eventDateParam);

                    var evtTimeIntParam = dbCmd.CreateParameter();
                    evtTimeIntParam.ParameterName = "@eventTimeInt";
                    evtTimeIntParam.Value = eventTimeInt;
                    dbCmd.Parameters.Add(evtTimeIntParam);

                    var eventTimeParam = dbCmd.CreateParameter();
                    eventTimeParam.ParameterName = "@eventTime";
                    eventTimeParam.Value = actEventTime;
                    dbCmd.Parameters.Add(eventTimeParam);

                    var addressParam = dbCmd.CreateParameter();
                    addressParam.ParameterName = "@fullAddress";
                    addressParam.Value = fullAddress;
                    dbCmd.Parameters.Add(addressParam);

                    var addressDescParam = dbCmd.CreateParameter();
                    addressDescParam.ParameterName = "@addressDescription";
                    addressDescParam.Value = addressDescription;
                    dbCmd.Parameters.Add(addressDescParam);

                    var deviceParam = dbCmd.CreateParameter();
                    deviceParam.ParameterName = "@device";
                    deviceParam.Value = device;
                    dbCmd.Parameters.Add(deviceParam);

                    var deviceTypeParam = dbCmd.CreateParameter();
                    deviceTypeParam.ParameterName = "@devType";
                    deviceTypeParam.Value = deviceType;
                    dbCmd.Parameters.Add(deviceTypeParam);

                    var evtCodeParam = dbCmd.CreateParameter();
                    evtCodeParam.ParameterName = "@evtCode";
                    evtCodeParam.Value = msg.EventCode;
                    dbCmd.Parameters.Add(evtCodeParam);

                    var evtDescParam = dbCmd.CreateParameter();
                    evtDescParam.ParameterName = "@evtDesc";
                    evtDescParam.Value = evtDescResource;
                    dbCmd.Parameters.Add(evtDescParam);

                    var nameParam = dbCmd.CreateParameter();
                    nameParam.ParameterName = "nameP";
                    nameParam.Value = name;
                    dbCmd.Parameters.Add(nameParam);

                    var d2Param = dbCmd.CreateParameter();
                    d2Param.ParameterName = "@data2";
                    d2Param.Value = msg.Data2;
                    dbCmd.Parameters.Add(d2Param);

                    var logTypeParam = dbCmd.CreateParameter();
                    logTypeParam.ParameterName = "@logType";
                    logTypeParam.Value = logType;
                    dbCmd.Parameters.Add(logTypeParam);

                    dbCmd.ExecuteNonQuery();
                    success = true;
                }
                catch (Exception ex)
                {
                    Logger.Error($"LogAlarm - Could not write to db :[{alarmInsertText}]");
                    Logger.Error(ex);
                }

            }
            return success;
        }

        /// <summary>
        /// Builds one tab-separated line: the event date and time in quotes, the time again, the
        /// group, address and description, a fixed marker field, then name, Data1, an empty field
        /// and the event code. The line goes to Write_EventAlarm as a display entry. Errors are not
        /// caught here.
        /// </summary>
        protected void DisplayInEventManager(UEventArgs msg, string fullAddress, string addressDesc, string name, double controllerGroup)
        {
            //Display event
            //logtype 0 = log
            //logtype 1 = alarm
            //logtype 2 = display to event manager ON
            var evtString = $"'{msg.EventTime.ToString("yyyyMMdd HH:mm:ss")}'\t{msg.EventTime.ToString("HH:mm:ss")}\t{controllerGroup}\t{fullAddress}\t{addressDesc}\t;~~^EVENT^~~;" +
                $"\t{name}\t{msg.Data1}\t\t{msg.EventCode}";
            _functions.Write_EventAlarm(evtString, LOG_TYPE_DISPLAY);
        }

        /// <summary>
        /// Does not send mail itself. It writes an email request as a key=value command file into
        /// UConstants.RemotePath. When the shell process named in the code is running, it starts
        /// that executable hidden, with the file name as its argument. If that process is not
        /// running, the file is still written and nothing is started. Any failure is logged, not
        /// rethrown.
        /// </summary>
        protected void SendNotification(UEventArgs msg, string emailTo, string fullAddress, double controllerGroup, string addressDescription, string eventDescription, string alarmMsg, string controllerGroupName)
        {
            try
            {
                var sTo = $"To={emailTo}\n";
                var sSubject = $"Subject={eventDescription}: {addressDescription}\n";
                var sBody = string.Empty;


                var sbBody = new StringBuilder();
                sbBody.Append("Body=");
                // Body lines are joined with VB_NEWLINE instead of real line breaks, so the body
                // stays on the single Body= line; labels are wrapped in HTML bold tags.
                sbBody.Append("<b>Date:</b> " + msg.EventTime.ToString("MMM dd, yyyy  HH:mm:ss") + VB_NEWLINE);
                sbBody.Append($"<b>Controller Group {controllerGroup}:</b> {controllerGroupName}");
                sbBody.Append(VB_NEWLINE);
                sbBody.Append($"<b>Address:</b> {fullAddress}{VB_NEWLINE}");
                sbBody.Append($"<b>Where:</b> {addressDescription}{VB_NEWLINE}");
                sbBody.Append($"<b>Event:</b> {eventDescription}{VB_NEWLINE}");
                if (!string.IsNullOrEmpty(alarmMsg))
                {
                    sbBody.Append("<b>Message:</b> " + alarmMsg + VB_NEWLINE);
                }
                sBody = sbBody.ToString();
                // The builder is reused: the body text is saved, then the builder is cleared and
                // refilled with the section header, the command, To, Subject and Body in that
                // order.
                sbBody.Clear();
                sbBody.Append("[OS]\n");
                sbBody.Append("Command=EMail\n");
                sbBody.Append(sTo);
                sbBody.Append(sSubject);
                sbBody.Append(sBody);
                // The file name joins the machine name, _email and a timestamp from the format
                // string, with the IS2 extension. The launched process receives this bare name,
                // not the full path.
                var sFile = $"{System.Environment.MachineName}_email{DateTime.Now.ToString("yyyyMMHHmmssfff")}.IS2";
                var file = $@"{UConstants.RemotePath}\{sFile}";
                var sContents = sbBody.ToString();
                sContents = sContents.Replace("»", ">>");
                sContents = sContents.Replace("«", "<<");
                System.IO.File.WriteAllText(file, sContents);

                if (System.Diagnostics.Process.GetProcessesByName("IS2_Shell").Length > 0)
                {
                    var proc = new Process();
                    var processInf = new ProcessStartInfo();

                    processInf.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                    processInf.FileName = $@"{UConstants.RemotePath}\IS2_Shell.exe";
                    processInf.Arguments = sFile;
                    processInf.UseShellExecute = true;
                    proc.StartInfo = processInf;
                    proc.Start();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }

        /// <summary>
        /// Writes each DevMessage line at Debug level. A non-UDevEventArgs argument or a null list
        /// throws inside the try and is swallowed without logging.
        /// </summary>
        protected void HandleDebugEvent(object o, EventArgs messageArgs)
        {
            var msg = messageArgs as UDevEventArgs;
            try
            {
                foreach (var str in msg.DevMessage)
                {
                    Logger.Debug(str);
                }
            }
            catch { }
        }

        /// <summary>
        /// Copying the delegate to a local first means a handler removed on another thread between
        /// the check and the call cannot cause a NullReferenceException.
        /// </summary>
        protected virtual void OnDriverEventAvailable(EventArgs e)
        {
            var handler = DriverEventAvailable;
            handler?.Invoke(this, e);
        }

        /// <summary>
        /// Drains CommandFileQueue one path at a time: it reads the file, keeps the non-empty
        /// lines, deletes the file, then hands the lines to ExecuteCommand. Because deletion comes
        /// first, a command that throws is not retried from the same file. A null path or a file
        /// that cannot be opened exclusively ends this run; that path has left the queue, but a
        /// file still on disk is queued again by the next folder scan.
        /// </summary>
        protected void ProcessCommandFile(object placeholder)
        {
            var filePath = string.Empty;
            try
            {
                while (this.CommandFileQueue.Count > 0)
                {
                    CommandFileQueue.TryDequeue(out filePath);
                    if (string.IsNullOrEmpty(filePath) || !IsFileReady(filePath))
                    {
                        return;
                    }
                    var cmdContent = new List<string>();
                    using (var sr = new StreamReader(filePath))
                    {
                        Logger.Info($"Processing File : {filePath}");
                        string line;
                        while ((line = sr.ReadLine()) != null)
                        {
                            if (!string.IsNullOrEmpty(line))
                            {
                                cmdContent.Add(line);
                            }
                        }
                    }

                    File.Delete(filePath);
                    if (cmdContent.Count > 0)
                    {
                        ExecuteCommand(cmdContent);
                    }
                }
            }
            catch (IOException ex)
            {
                // An IOException while reading or deleting leaves the file on disk for the folder
                // scan to pick up again; the rest of the queue waits for the next run.
                Logger.Warn($"IOException for file {filePath}; - {ex.Message}");
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                // Re-arms this timer for one more run 1000 ms later, whether the run drained the
                // queue, returned early or failed.
                this.FileCommandWatcherTimer.Change(1000, -1);
            }
        }

        /// <summary>
        /// Executes commands that are relating to the driver itself (ie. restart/reload data... and such).
        /// </summary>
        /// <param name="splitString"></param>
        /// <returns></returns>
        protected bool ExecuteDriverCommand(string[] splitString)
        {
            // The first three characters of the first token, lower-cased, pick the command, so
            // FIN, Finish and fin all stop the driver. dnl, cnr, cnd, ini, ram, clr and dwn are
            // accepted with no action and return true. An unknown prefix returns false, and a
            // first token shorter than three characters returns true without any action. An empty
            // array, or pol with fewer than three tokens or a non-numeric id, throws to the
            // caller.
            var success = true;
            if (splitString[0].Length >= 3)
            {
                var commandType = splitString[0].Substring(0, 3).ToLower();
                switch (commandType)
                {
                    case "dnl":
                    case "cnr":
                    case "cnd":
                    case "ini":
                    case "ram":
                    case "clr":
                        break;
                    case "dwn":
                        break;
                    case "fin":
                        // fin processes the HS002 stop event synchronously, then sets StopService,
                        // after which the database poll no longer re-arms.
                        Logger.Info($"Stop to service has been initiated via command");
                        DriverStopMessage();
                        StopService = true;
                        break;
                    case "pol":
                        // The second token is parsed as the id passed to PollController, and the
                        // third must be exactly 1 to pass true; any other value, such as 0 or
                        // true, passes false.
                        var driverId = uint.Parse(splitString[1]);
                        var startPolling = splitString[2].Equals("1");
                        PollController(driverId, startPolling);
                        break;
                    default:
                        success = false;
                        break;
                }
            }
            return success;
        }

        /// <summary>
        /// Lists every file in CommandFolderPath, oldest LastWriteTime first, and offers each path
        /// not already queued to CommandCreated, which may wait about a second for each locked
        /// file. CommandFolderPath starts empty; while it is empty, DirectoryInfo throws, and the
        /// exception is logged. The finally re-arms this timer for 250 ms in every case.
        /// </summary>
        protected void ProcessCommandFolder(Object placeholder)
        {
            try
            {
                if (StopService)
                {
                    DatabaseCommandWatcherTimer.Change(Timeout.Infinite, Timeout.Infinite);
                }
                // GetFiles takes every file whatever its extension, and CommandCreated queues any
                // of them once it is free.
                var commands = new DirectoryInfo(CommandFolderPath).GetFiles().OrderBy(f => f.LastWriteTime).Select(f => f.Name).ToList();

                if (commands.Any())
                {
                    Logger.Trace($"Found [{commands.Count()}] command files that have not been executed yet in [{CommandFolderPath}]...");
                    foreach (var command in commands)
                    {
                        var evtArgs = new FileSystemEventArgs(WatcherChangeTypes.Changed, CommandFolderPath, Path.GetFileName(command));
                        if (!CommandFileQueue.Contains(evtArgs.FullPath))
                        {
                            CommandCreated(null, evtArgs); // wrapped in a loop because of file lock issues
                        }
                        else
                        {
                            Logger.Trace($"Skipping {evtArgs.FullPath} because it is already queued.");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                this.CommandFolderWatcherTimer.Change(COMMANDFOLDER_POLL_DELAY, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Reads the controller_commands rows whose Address starts with this driver's id and a dot,
        /// and runs each row's cmd through ExecuteCommand in the order the query returns them. It
        /// then deletes the processed rows with one DELETE listing their ids. Once StopService is
        /// true, the finally stops re-arming the timer; otherwise the poll runs again 100 ms later.
        /// The early return for an empty table still passes through the finally.
        /// </summary>
        protected void ProcessCommandFromDatabase(Object placeholder)
        {
            try
            {
                if (StopService)
                {
                    DatabaseCommandWatcherTimer.Change(Timeout.Infinite, Timeout.Infinite);
                }

                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;
                    dbc.Open();
                    SetAppRole(dbCmd);

                    dbAdapter.SelectCommand = dbCmd;

                    // With DriverId 1950 the filter is LIKE '1950.%', which matches 1950.1 and
                    // 1950.2.3 but not 19501.
                    dbCmd.CommandText = $"SELECT * from controller_commands where Address like '{DriverId}.%'";

                    var cmdTable = new DataTable();
                    dbAdapter.Fill(cmdTable);
                    var delString = new StringBuilder();

                    try
                    {
                        if (cmdTable.Rows.Count == 0)
                        {
                            return;
                        }
                        foreach (DataRow cmdRow in cmdTable.Rows)
                        {
                            try
                            {
                                var cmdStr = new List<string>();
                                cmdStr.Add((string)cmdRow["cmd"]);

                                if (cmdStr.Count > 0)
                                {
                                    ExecuteCommand(cmdStr);
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.Error(ex);
                            }
                            // Ids are collected after their command has run. A command that
                            // throws (or a null cmd) is logged and its row deleted too, as a
                            // command file is, so the rows after it still run.
                            delString.Append(cmdRow["id"]?.ToString() + ",");
                        }
                    }
                    catch { }

                    try
                    {
                        // Drops the trailing comma, so ids 4, 7 and 9 give ID IN (4,7,9). A
                        // failure in the delete is swallowed, and rows left in the table run again
                        // on the next poll.
                        delString.Remove(delString.Length - 1, 1);
                        dbCmd.CommandText = string.Format("DELETE FROM controller_commands WHERE ID IN (" + delString.ToString() + ")");
                        dbCmd.ExecuteNonQuery();
                    }
                    catch { }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                if (!StopService)
                {
                    DatabaseCommandWatcherTimer.Change(DATABASE_POLL_DELAY, Timeout.Infinite);
                }
            }
        }
        #endregion Event Handling Methods
     
        #region Helper Methods


        /// <summary>
        /// Turns a code into a resource number: the two-letter prefix chooses a block and the rest
        /// is parsed and added to it. RI005 gives 5 + 24000 = 24005, and TS002 gives 29002. An
        /// unknown prefix leaves the bare number. A null code, one shorter than three characters or
        /// one with a non-numeric tail returns an empty string. With three-digit tails the largest
        /// sum, PC999, is 31999, within the short range.
        /// </summary>
        protected string GetEventDescription(string eventCode)
        {
            string eventDesc = string.Empty;

            try
            {
                string res = eventCode.Substring(0, 2);
                short resNum = short.Parse(eventCode.Substring(2));

                switch (res)
                {
                    case "AZ":
                        resNum += 15000;
                        break;
                    case "CE":
                        resNum += 16000;
                        break;
                    case "DO":
                        resNum += 17000;
                        break;
                    case "HS":
                        resNum += 18000;
                        break;
                    case "II":
                        resNum += 19000;
                        break;
                    case "IO":
                        resNum += 20000;
                        break;
                    case "MC":
                        resNum += 21000;
                        break;
                    case "OO":
                        resNum += 22000;
                        break;
                    case "PO":
                        resNum += 23000;
                        break;
                    case "RI":
                        resNum += 24000;
                        break;
                    case "RO":
                        resNum += 25000;
                        break;
                    case "SA":
                        resNum += 26000;
                        break;
                    case "SE":
                        resNum += 27000;
                        break;
                    case "TC":
                        resNum += 28000;
                        break;
                    case "TS":
                        resNum += 29000;
                        break;
                    case "UC":
                        resNum += 30000;
                        break;
                    case "PC":
                        resNum += 31000;
                        break;
                }
                eventDesc = _functions.Resource_Str(resNum);
            }
            catch { }
            return eventDesc;
        }

        /// <summary>
        /// Gets the details for a given event and controller address. (For specific log type to be used for any device event... (ie. show in EM or alarm popup window))
        /// </summary>
        /// <param name="eventCode"></param>
        /// <param name="address"></param>
        /// <returns></returns>
        protected DataRow GetEventInformation(string eventCode, string address)
        {
            // Runs two queries in one batch: the event's row from event_descriptions, and any
            // device_specific_logging row for this event and address. When both exist and the
            // device row's log_type is non-zero, its log_type, alarm_mm, alarm_message and email
            // replace the general values in the returned row. These changes stay in memory and are
            // not written back. Without a general row the device row is ignored and null is
            // returned. An error is logged, and whatever was found before it is returned.
            DataRow drEvt = null;
            try
            {

                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);

                    dbCmd.CommandText = "SELECT * from event_descriptions WHERE event_id=@eventCode;SELECT * from device_specific_logging WHERE event_id=@eventCode AND address = @address;";
                    AddParameter(dbCmd, "@eventCode", eventCode);
                    AddParameter(dbCmd, "@address", address);
                    dbAdapter.SelectCommand = dbCmd;
                    var dsLog = new DataSet();
                    dbAdapter.Fill(dsLog);
                    if (dsLog.Tables[0].Rows.Count > 0)
                    {
                        drEvt = dsLog.Tables[0].Rows[0];
                    }

                    if (dsLog.Tables[1].Rows.Count > 0)
                    {
                        if (drEvt != null)
                        {
                            var devLog = dsLog.Tables[1].Rows[0];
                            var logType = Convert.ToInt32(devLog["log_type"]);
                            if (logType != 0)
                            {
                                drEvt["log_type"] = devLog["log_type"];
                                drEvt["alarm_mm"] = devLog["alarm_mm"];
                                drEvt["alarm_message"] = devLog["alarm_message"];
                                drEvt["email"] = devLog["email"];
                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            return drEvt;
        }

        /// <summary>
        /// Gets driver information from the database. This will be the driver type and data paths along with generic configuration info.
        /// </summary>
        /// <param name="driverAddress"></param>
        /// <returns></returns>
        protected DataRow GetDriverInfo(string driverAddress) //Get Driver Details
        {
            // Returns the first drivers row with the given driver_id, or null when none matches.
            // Any exception is swallowed without logging, so a failed query also gives null.
            DataRow drDrvr = null;
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);

                    dbCmd.CommandText = "SELECT * from drivers where driver_id = @driverAddress";
                    AddParameter(dbCmd, "@driverAddress", driverAddress);

                    dbAdapter.SelectCommand = dbCmd;
                    var dsDrvr = new DataTable();
                    dbAdapter.Fill(dsDrvr);
                    if (dsDrvr.Rows.Count > 0)
                    {
                        drDrvr = dsDrvr.Rows[0];
                    }
                }
            }
            catch { }

            return drDrvr;
        }

        /// <summary>
        /// Looks for a rule under the driver name and, when there is none, adds two rules for
        /// LocalPath\Drivers\{DriverNumber}.exe, one inbound and one outbound. Any existing rule
        /// with that name, whatever program it covers, prevents both additions. Exceptions are not
        /// caught here; when this runs from the constructor, its catch logs them.
        /// </summary>
        protected virtual void InitFirewallRules()
        {
            //Check for firewall rule
            //If it does not exist, add one
            if (!_functions.FirewallRuleExists(this.DriverName))
            {
                _functions.AddProgramToFirewall(this.DriverName, $@"{UConstants.LocalPath}\Drivers\{DriverNumber}.exe",
                    LibFunctions.FirewallDirection.Inbound, true);
                _functions.AddProgramToFirewall(this.DriverName, $@"{UConstants.LocalPath}\Drivers\{DriverNumber}.exe",
                    LibFunctions.FirewallDirection.Outbound, true);
            }

        }

        /// <summary>
        /// Finds the NLog target named after DriverNumber and renders its file name with an empty
        /// log event to get a path. It then deletes every file in that path's folder last written
        /// more than NUM_LOG_DAYS days ago: with 7, a file written 8 days ago is deleted and one
        /// written 6 days ago stays. Every file in the folder counts, not only this target's files.
        /// A missing or non-file target leaves fileTarget null, and the resulting exception is
        /// logged.
        /// </summary>
        protected virtual void ClearLogFiles()
        {
            try
            {
                var config = LogManager.Configuration;
                var fileTarget = config.FindTargetByName(DriverNumber.ToString()) as FileTarget;
                var defaultLogEvent = new LogEventInfo();
                string logDirectory = fileTarget.FileName.Render(defaultLogEvent);

                if (!string.IsNullOrEmpty(logDirectory))
                {
                    var fi = new FileInfo(logDirectory);
                    var logPath = fi.Directory.FullName;
                    if (Directory.Exists(logPath))
                    {
                        var files = Directory.GetFiles(logPath);
                        foreach (var file in files)
                        {
                            var info = new FileInfo(file);
                            if (info.LastWriteTime.AddDays(NUM_LOG_DAYS) < DateTime.Now)
                            {
                                File.Delete(info.FullName);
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
        /// Does nothing unless SqlAppRole is non-zero and the database is SQL Server. It executes
        /// on cmd itself, so afterwards CommandText holds the role statement and callers must set
        /// their own text after this call.
        /// </summary>
        protected void SetAppRole(DbCommand cmd)
        {
            if (SqlAppRole != 0)
            {
                if (DBType == DatabaseType.SqlServer)
                {
                    try
                    {
                        // Quotes are doubled so the role name and password stay inside their
                        // literals. The role applies per connection, so this runs on each new
                        // connection before the real statement. Errors are logged.
                        cmd.CommandText = $"EXEC sp_setapprole '{DBAppUsername.Replace("'", "''")}', '{DBAppPassword.Replace("'", "''")}'";
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex, "Unable to set the application role.");
                    }
                }
            }
        }

        /// <summary>
        /// Parameters accumulate on the command, so every later statement on the same command
        /// carries them too.
        /// </summary>
        protected static void AddParameter(DbCommand cmd, string name, object value)
        {
            var param = cmd.CreateParameter();
            param.ParameterName = name;
            // A null argument is stored as DBNull.Value so that it is sent as SQL NULL.
            param.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(param);
        }

        /// <summary>
        /// Uses the HS901 path of UpdateStatus: it sets the Drivers status to 1 for DriverId, then
        /// upserts state 1 under the driver id stamped with updateTime. An updateTime older than
        /// the stored one leaves the states row as it is.
        /// </summary>
        public void UpdateDriverTime(DateTime updateTime)
        {
            try
            {
                string driverIdStr = DriverId.ToString();
                UpdateStatus(driverIdStr, "HS901", updateTime);
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the first column of the first row, null when there is no row, and DBNull.Value
        /// when the value is NULL; an error is logged and gives null.
        /// </summary>
        protected object GetSingleDatabaseValue(string table, string column, string searchParameter)
        {
            object val = null;
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);

                    dbCmd.CommandText = $"SELECT {column} from {table} where {searchParameter};";
                    val = dbCmd.ExecuteScalar();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return val;
        }

        /// <summary>
        /// Inserts an event_descriptions row only when none exists for the code, with Triggerred
        /// set to '0'. An existing row, including its description and log type, is never changed;
        /// CreateOrUpdateEvent, by contrast, updates the description.
        /// </summary>
        protected void AddEventType(string evtCode, string description, short loggingLevel)
        {
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);

                    AddParameter(dbCmd, "@evtCode", evtCode);
                    AddParameter(dbCmd, "@description", description);
                    AddParameter(dbCmd, "@logType", loggingLevel);
                    dbCmd.CommandText = "SELECT count(*) from event_descriptions where event_id = @evtCode";
                    if (Convert.ToInt32(dbCmd.ExecuteScalar()) == 0)
                    {
                        dbCmd.CommandText = "INSERT INTO Event_Descriptions (Event_ID, Description, Log_Type, Triggerred) VALUES (@evtCode, @description, @logType, '0')";
                        dbCmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Batch of two queries: table 0 holds the Controllers row for the address, and table 1 the
        /// regions rows joined to their descriptions for the same address. Empty results still
        /// produce tables, so an unknown controller shows as zero rows rather than null. On error,
        /// null is returned.
        /// </summary>
        protected DataSet GetControllerInfo(string controllerAddress)
        {
            DataSet ds = null;
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);

                    dbCmd.CommandText = "SELECT * from Controllers where Address = @address; select * from regions join Region_Descriptions on regions.Region_ID = Region_Descriptions.Region_ID where address = @address";
                    AddParameter(dbCmd, "@address", controllerAddress);

                    dbAdapter.SelectCommand = dbCmd;
                    var dsHardware = new DataSet();
                    dbAdapter.Fill(dsHardware);
                    if (dsHardware.Tables.Count > 0)
                    {
                        ds = dsHardware;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return ds;
        }

        /// <summary>
        /// Same shape as GetControllerInfo, for sub_controllers; the region lookup uses the
        /// subcontroller's own address.
        /// </summary>
        protected DataSet GetSubcontrollerInfo(string subcontrollerAddress)
        {
            DataSet ds = null;
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);

                    dbCmd.CommandText = "SELECT * from sub_controllers where Address = @address; select * from regions join Region_Descriptions on regions.Region_ID = Region_Descriptions.Region_ID where address = @address";
                    AddParameter(dbCmd, "@address", subcontrollerAddress);

                    dbAdapter.SelectCommand = dbCmd;
                    var dsSub = new DataSet();
                    dbAdapter.Fill(dsSub);
                    if (dsSub.Tables.Count > 0)
                    {
                        ds = dsSub;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return ds;
        }

        /// <summary>
        /// The region lookup uses only the first two dot-separated parts of the device address, so
        /// device 1950.2.7 looks up regions for 1950.2. An address with fewer than two parts throws
        /// IndexOutOfRangeException, which is logged, and null is returned.
        /// </summary>
        protected DataSet GetDeviceInfo(string deviceAddress)
        {
            DataSet ds = null;
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    var split = deviceAddress.Split('.');
                    dbc.ConnectionString = DBConnString;
                    dbc.Open();
                    dbCmd.Connection = dbc;
                    dbCmd.CommandTimeout = 20;

                    SetAppRole(dbCmd);
                    dbCmd.CommandText = "SELECT * from devices where Address = @address;" +
                                   "select * from regions join Region_Descriptions on regions.Region_ID = Region_Descriptions.Region_ID where address = @regionAddress;";
                    AddParameter(dbCmd, "@address", deviceAddress);
                    AddParameter(dbCmd, "@regionAddress", $"{split[0]}.{split[1]}");

                    dbAdapter.SelectCommand = dbCmd;
                    var dsDev = new DataSet();
                    dbAdapter.Fill(dsDev);
                    if (dsDev.Tables.Count > 0)
                    {
                        ds = dsDev;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            return ds;
        }

        /// <summary>
        /// Keyed by address and propName: it counts matching rows, then updates or inserts. A
        /// non-empty stringVal goes to stringval; otherwise blobVal goes to blobval, and a null
        /// blob becomes SQL NULL through AddParameter. Only the chosen column is written, so moving
        /// a property from text to blob leaves the old stringval in place.
        /// </summary>
        protected void InsertOrUpdateHardwareProperty(string address, string propName, string stringVal, byte[] blobVal)
        {
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {

                    dbc.ConnectionString = DBConnString;
                    dbCmd.Connection = dbc;
                    dbc.Open();

                    AddParameter(dbCmd, "@address", address);
                    AddParameter(dbCmd, "@propName", propName);
                    AddParameter(dbCmd, "@stringVal", stringVal);
                    AddParameter(dbCmd, "@blobVal", blobVal);
                    dbCmd.CommandText = "SELECT count(*) from hardware_properties where address = @address AND propName = @propName;";
                    if (Convert.ToInt32(dbCmd.ExecuteScalar()) == 0)
                    {
                        if (!string.IsNullOrEmpty(stringVal))
                        {
                            dbCmd.CommandText = "INSERT INTO hardware_properties (address, propname, stringval) VALUES (@address, @propName, @stringVal);";
                        }
                        else
                        {
                            dbCmd.CommandText = "INSERT INTO hardware_properties (address, propname, blobval) VALUES (@address, @propName, @blobVal);";
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(stringVal))
                        {
                            dbCmd.CommandText = "UPDATE hardware_properties SET stringval = @stringVal WHERE address = @address AND propName = @propName;";
                        }
                        else
                        {
                            dbCmd.CommandText = "UPDATE hardware_properties SET blobval = @blobVal WHERE address = @address AND propName = @propName;";
                        }
                    }

                    dbCmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// A value starting with ~~~ has every leading ~ removed, and the rest is passed to
        /// xKeyShow with UConstants.KEYWORD; any other value is returned as given. A null argument
        /// throws at StartsWith.
        /// </summary>
        protected string DecryptPassword(string origPassword)
        {
            var password = origPassword;
            if (password.StartsWith("~~~"))
            {
                password = password.TrimStart('~');
                password = _functions.xKeyShow(ref password, UConstants.KEYWORD);
            }
            return password;
        }

        /// <summary>
        /// Upserts an event_descriptions row keyed by event_id. A new row gets the description,
        /// DefaultLogLevel and triggered 0; an existing row gets only the new description, so a log
        /// type changed in the database survives. The MariaDB form takes its update path only
        /// through a unique key on event_id. For any other DBType, CommandText stays empty and
        /// nothing is executed.
        /// </summary>
        protected void CreateOrUpdateEvent(string eventCode, string description, int DefaultLogLevel)
        {
            try
            {
                using (var dbc = DbFactory.CreateConnection())
                using (var dbCmd = DbFactory.CreateCommand())
                using (var dbAdapter = DbFactory.CreateDataAdapter())
                {
                    dbc.ConnectionString = DBConnString;
                    dbCmd.Connection = dbc;
                    dbc.Open();

                    switch (DBType)
                    {
                        case DatabaseType.SqlServer:
                            dbCmd.CommandText = $@" MERGE INTO event_descriptions AS target USING (VALUES (@eventID, @eventDescription, @logType)) AS source (event_id, description, logType)
														ON target.event_id = source.event_id
														WHEN MATCHED THEN
															 UPDATE SET target.event_id = source.event_id, target.description = source.description
														WHEN NOT MATCHED THEN
															 INSERT (event_id, description, log_type, triggered)
															 VALUES (source.event_id, source.description, source.logType, 0);";
                            break;
                        case DatabaseType.MariaDB:
                            dbCmd.CommandText = $@"INSERT INTO event_descriptions (event_id, description, log_type, triggered) VALUES(@eventId, @eventDescription, @logType, 0) ON DUPLICATE KEY UPDATE event_id = @eventID, description = @eventDescription";
                            break;
                    }

                    var evtparameter = dbCmd.CreateParameter();
                    evtparameter.ParameterName = "@eventId";
                    evtparameter.Value = eventCode;
                    dbCmd.Parameters.Add(evtparameter);

                    var descParam = dbCmd.CreateParameter();
                    descParam.ParameterName = "@eventDescription";
                    descParam.Value = description;
                    dbCmd.Parameters.Add(descParam);

                    var logParam= dbCmd.CreateParameter();
                    logParam.ParameterName = "@logType";
                    logParam.Value = DefaultLogLevel;
                    dbCmd.Parameters.Add(logParam);

                    if (!string.IsNullOrEmpty(dbCmd.CommandText))
                    {
                        dbCmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Passes a fixed sample string through xKeyHide and then xKeyShow with UConstants.KEYWORD
        /// and prints each stage to the console; nothing is returned or compared.
        /// </summary>
        public void Test()
        {
            var orig = "aB1cD2eF3gH4iJ5kL6mN7oP8qR9sT0uVwXyZxYzVuT0sR9qP8oN7mL6kJ5iH4gF3eD2cB1a";
            Console.WriteLine("Before encryption : [" + orig + "]");
            var data = _functions.xKeyHide(orig, UConstants.KEYWORD);
            Console.WriteLine("After Encryption xKeyHide : [" + data + "]");
            var info = _functions.xKeyShow(ref data, UConstants.KEYWORD);
            Console.WriteLine("After Decode xKeyShow : " + info);
        }

        #endregion Helper Methods
    }
}
