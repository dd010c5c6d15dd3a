/*
 * Hosts a set of access-control drivers as one Windows service. The constructor reads database
 * settings through IS2Lib and builds a MariaDB or SQL Server connection string. It then looks up
 * this machine's row in the Drivers table to get DriverId and creates the per-driver data folders.
 * OnStart starts the drivers chosen by the EnabledService flags and arms two one-shot timers: one
 * runs commands queued in controller_commands for DriverId, the other stamps each driver's time.
 * Each timer callback re-arms its own timer in a finally block, so it never overlaps itself. A
 * background watcher stops the host once StopService is set or every driver has stopped.
 */
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using UCommon;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using UCommon.Base;
using System.ComponentModel.Design;
using System.Data;

namespace DalleMex
{
    public class ServiceRunner : ServiceBase
    {
        /// <summary>
        /// Bit flags; OnStart masks each EnabledService value out of this to decide which drivers
        /// to start.
        /// </summary>
        private EnabledService ServicesToStart { get; set; }
        /// <summary>
        /// Set in the constructor to the MySqlConnector factory for MariaDB or the SqlClient
        /// factory for SQL Server; for any other DatabaseType it is left unset.
        /// </summary>
        protected DbProviderFactory DbFactory;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Application role name; together with DBAppPassword it is sent to sp_setapprole by
        /// SetAppRole.
        /// </summary>
        internal string DBAppUsername { get; private set; } = string.Empty;
        private string DBAppPassword { get; set; } = string.Empty;
        /// <summary>
        /// Raw numeric setting, cast straight to DatabaseType in the constructor, so it must equal
        /// one of that enum's values.
        /// </summary>
        private int SqlServer { get; set; }
        /// <summary>
        /// Nonzero turns on the SQL Server application role: SetAppRole runs only then, and the
        /// constructor disables connection pooling.
        /// </summary>
        private int SqlAppRole { get; set; }
        /// <summary>
        /// An empty setting is read as 0.
        /// </summary>
        private int DBTimeout { get; set; }
        private string DBConnString { get; set; } = string.Empty;
        private UCommon.Enum.DatabaseType DBType { get; set; } = UCommon.Enum.DatabaseType.MariaDB;
        private List<UBaseService> RunningServices { get; set; } = new List<UBaseService>();

        /// <summary>
        /// Driver_Id of this machine's row in Drivers; stays 0 when no row matches or the lookup
        /// fails. It is the controller_commands Address, the data folder name and the ControllerID
        /// of the stop event.
        /// </summary>
        private int DriverId { get; set; }
        /// <summary>
        /// The initializer is overwritten by the constructor's executableNumber (a get-only
        /// auto-property can be assigned in the constructor). It is the Driver_Type in the lookup
        /// and the exe name in the firewall rule.
        /// </summary>
        private int DriverNumber { get; } = 22000;

        /// <summary>
        /// Set by OnStop, by the fin command and by the ESC key; TestStartup, WaitForStopKey and
        /// StopServiceWatcher poll it to end their loops.
        /// </summary>
        private bool StopService { get; set; }

        /// <summary>
        /// Heartbeat timer, armed once in OnStart and re-armed by UpdateDriverTime after every run.
        /// </summary>
        protected Timer UpdateDriverTimeTimer { get; set; }
        protected TimerCallback UpdateDriverTimeCallback { get; set; }
        private string HostName { get; } = Environment.MachineName;

        /// <summary>
        /// Replaced in OnStart by the name of the last driver started; InitFirewallRules uses
        /// whatever value it holds when called as the rule name.
        /// </summary>
        protected static string DriverName { get; set; } = "DrateLix Driver";

        protected string LocalDriverPath { get; set; } = string.Empty;

       /// <summary>
       /// Source of every configuration value the constructor reads, and the firewall helper;
       /// init() must run before any ReadSys1 call.
       /// </summary>
       IS2000_Library.LibFunctions IS2Lib { get; set; }

        public event EventHandler DriverEventAvailable;

        /// <summary>
        /// The name is rebuilt on each access from the prefix and the runtime type's full name, so
        /// a subclass logs under its own name.
        /// </summary>
        protected ILogger Logger
        {
            get
            {
                return LogManager.GetLogger("DraroNex." + this.GetType().FullName);
            }
        }

        protected TimerCallback DatabaseCommandWatcherCallback { get; set; }
        /// <summary>
        /// One-shot poll timer; ServiceRunnerProcessCommandFromDatabase re-arms it after each run.
        /// </summary>
        protected Timer DatabaseCommandWatcherTimer { get; set; }

      /// <summary>
      /// Step order matters: connection settings first, then the DriverId lookup that needs them,
      /// then EnsureDataDirectory, whose path needs DriverId.
      /// </summary>
      public ServiceRunner (EnabledService servicesToRun, int executableNumber)
        {
            ServicesToStart = servicesToRun;
            IS2Lib = new IS2000_Library.LibFunctions();
            IS2Lib.init();

            DriverNumber = executableNumber;
            // Both passwords are read encrypted and only turned into usable text by xKeyShow
            // below.
            string sqlAppPwdCrypt = IS2Lib.ReadSys1("OS", "Database_AppPassword");
            string sqlPwdCrypt = IS2Lib.ReadSys1("OS", "Database_Passwordn");

            string dbTimeout = IS2Lib.ReadSys1("OS", "Database_Timeout");

            // int.Parse sits outside any try, so an empty or non-numeric setting makes the
            // constructor throw. A nonzero value sets dbAuth, which on SQL Server keeps UID and
            // PWD out of the connection string.
            bool dbAuth = int.Parse(IS2Lib.ReadSys1("OS", "Database_Auth")) != 0;
            string sqlAppRole = IS2Lib.ReadSys1("OS", "SQL_AppRole");
            string dbUserName = IS2Lib.ReadSys1("OS", "Database_UserName");
            string sqlPassword = IS2Lib.xKeyShow(ref sqlPwdCrypt, "KEY_PLACEHOLDER");


            DBAppUsername = IS2Lib.ReadSys1("OS", "Database_AppName");
            DBAppPassword = IS2Lib.xKeyShow(ref sqlAppPwdCrypt, "KEY_PLACEHOLDER");

            string connString = IS2Lib.ReadSys1("OS", "Cxn_Access_Control");
            // Also parsed outside the try; a missing SQL_Server setting makes the constructor
            // throw.
            SqlServer = int.Parse(IS2Lib.ReadSys1("OS", "SQL_Server"));
            SqlAppRole=  string.IsNullOrEmpty(sqlAppRole)?0:int.Parse(sqlAppRole);
            DBTimeout = int.Parse(string.IsNullOrEmpty(dbTimeout) ? "0" : dbTimeout);

            DBType = (UCommon.Enum.DatabaseType) SqlServer;
            if (DBType == UCommon.Enum.DatabaseType.MariaDB)
            {
                Logger.Info("Detected using MariaDB.");
                DbFactory = MySqlConnector.MySqlConnectorFactory.Instance;
                // Segments are edited by position. From s0;s1;s2;s3;s4;s5, RemoveAt(0) gives
                // s1..s5 and RemoveAt(3) then drops s4, leaving s1;s2;s3;s5. Index 1 is now s2,
                // where every "DB" is replaced by "Database". At least five segments are needed or
                // RemoveAt(3) throws.
                List<string> listString = new List<string>(connString.Split(';'));
                
                listString.RemoveAt(0);
                listString.RemoveAt(3);
                listString[1] = listString[1].Replace("DB","Database");
                // In MySqlConnector, ConvertZeroDateTime returns zero dates as DateTime.MinValue
                // instead of throwing, and Allow User Variables permits @variables in SQL text.
                listString.Add("ConvertZeroDateTime=true");
                listString.Add("Allow User Variables=True");
                connString = String.Join(";", listString);
            }
            else if (DBType == UCommon.Enum.DatabaseType.SqlServer)
            {
                Logger.Info("Detected using Sql Server.");
                DbFactory = SqlClientFactory.Instance;
                List<string> listString = new List<string>(connString.Split(';'));
                
                listString.RemoveAt(0);
                // Only a match after the first remaining segment is replaced or removed; in every
                // other case Pooling=true is appended and the list is otherwise left as it was.
                int idx = listString.FindIndex(z => z.StartsWith("OLE DB Services"));
                if (idx>0)
                {
                    if (SqlAppRole != 0)
                    {
                        // SetAppRole runs sp_setapprole on every opened connection, so pooling is
                        // turned off and each open gets a fresh connection.
                        Logger.Info("Detected using SQL App Role...Disabling Connection Pooling...");
                        listString[idx] = "Pooling=false";
                    }
                    else
                    {
                     listString.RemoveAt(idx);
                     listString.Add("Pooling=true");
                    }
                }else
                {
                    listString.Add("Pooling=true");
                }
                connString = String.Join(";", listString);
            }
            // Reduces to "anything except SQL Server with dbAuth": MariaDB always gets UID and
            // PWD, and SQL Server gets them only when dbAuth is false.
            if ((dbAuth == false && DBType == UCommon.Enum.DatabaseType.SqlServer) || DBType != UCommon.Enum.DatabaseType.SqlServer)
            {
                connString = string.Format("{0};UID={1};PWD={2}", connString, dbUserName, sqlPassword);
            }
            DBConnString = connString;

            // A failed lookup is only logged; DriverId stays 0 and construction continues to
            // EnsureDataDirectory.
            try
            {
                using (var connection = DbFactory.CreateConnection())
                {
                    using (var cmd = DbFactory.CreateCommand())
                    {
                        using (var dataAdapter = DbFactory.CreateDataAdapter())
                        {
                            connection.ConnectionString = DBConnString;
                            cmd.Connection = connection;
                            connection.Open();
                            // SetAppRole reuses cmd and clears its parameters, so the two added
                            // next are the only ones on the query.
                            SetAppRole(cmd);
                            cmd.CommandText = "select * from Drivers where Computer_Name=@computerName AND Driver_Type=@driverType";
                            AddParameter(cmd, "@computerName", HostName);
                            AddParameter(cmd, "@driverType", DriverNumber.ToString());
                            // SingleRow: only the first matching row is read.
                            DbDataReader row = cmd.ExecuteReader(CommandBehavior.SingleRow);

                            if (row.Read())
                            {
                                // A NULL Driver_Id becomes null, and Convert.ToInt32(null) gives
                                // 0.
                                object val = row["Driver_Id"] == DBNull.Value ? null : row["Driver_Id"];
                                DriverId = Convert.ToInt32(val);
                                val = row["Max_Time_Schedules"] == DBNull.Value ? null : row["Max_Time_Schedules"];
                            }
                            else
                            {
                                Logger.Error("Could not find the Driver in the Drivers table");
                            }

                            // The reader is closed before the using blocks dispose the command and
                            // connection.
                            row.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

            // Runs after the lookup because the folder name is DriverId; a failed lookup gives a
            // folder named 0.
            EnsureDataDirectory();
        }

        /// <summary>
        /// Acts only when no rule named DriverName exists, then adds an inbound and an outbound
        /// rule for LocalPath\Drivers\&lt;DriverNumber&gt;.exe, for example ...\Drivers\22000.exe.
        /// </summary>
        protected void InitFirewallRules()
        {
            if(IS2Lib.FirewallRuleExists(DriverName)==false)
            {
                IS2Lib.AddProgramToFirewall(DriverName,
                    string.Format(@"{0}\Drivers\{1}.exe", UCommon.UConstants.LocalPath, DriverNumber),
                    IS2000_Library.LibFunctions.FirewallDirection.Inbound,
                    true);

                IS2Lib.AddProgramToFirewall(DriverName,
                    string.Format(@"{0}\Drivers\{1}.exe", UCommon.UConstants.LocalPath, DriverNumber),
                    IS2000_Library.LibFunctions.FirewallDirection.Outbound,
                    true);
            }
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                Logger.Warn("Starting ServiceManager...");

                Logger.Warn(string.Format("Current culture is : [{0}]",System.Threading.Thread.CurrentThread.CurrentCulture));
                // DefaultThreadCurrentCulture applies to threads that have not set their own
                // culture, so timer and task threads created afterwards use en-US formatting.
                if(!System.Threading.Thread.CurrentThread.CurrentCulture.Name.Equals("en-US"))
                {
                   Logger.Warn("Forcing it to en-US culture to resolve DB issues?");
                   System.Globalization.CultureInfo.DefaultThreadCurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
                   System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
                   Logger.Warn(string.Format("Culture is now : [{0}]", System.Globalization.CultureInfo.DefaultThreadCurrentCulture));
                }
                base.OnStart(args);

                DatabaseCommandWatcherCallback = new TimerCallback(ServiceRunnerProcessCommandFromDatabase);
                // Period Infinite makes the timer fire once after TIMER_START_DELAY; the callback
                // re-arms it in its finally block.
                DatabaseCommandWatcherTimer = new Timer(DatabaseCommandWatcherCallback, null, UCommon.UConstants.TIMER_START_DELAY, Timeout.Infinite);

                UpdateDriverTimeCallback = new TimerCallback(UpdateDriverTime);
                UpdateDriverTimeTimer = new Timer(UpdateDriverTimeCallback, null, UCommon.UConstants.TIMER_START_DELAY, Timeout.Infinite);

                // Ends up holding the last driver started, which sets DriverName below.
                UBaseService service = null;

                // Each flag is tested on its own; for example ServicesToStart = Torus | Axis makes
                // only blnStartTorus and blnStartAxis true.
                bool blnStartOpenSdk = (ServicesToStart & EnabledService.Z9OpenSDK) == EnabledService.Z9OpenSDK;
                bool blnStartAssaDsr = (ServicesToStart & EnabledService.AssaDSR) == EnabledService.AssaDSR;
                bool blnStartTorus = (ServicesToStart & EnabledService.Torus) == EnabledService.Torus;
                bool blnStartMilestone = (ServicesToStart & EnabledService.Milestone) == EnabledService.Milestone;
                bool blnStartWebVideo = (ServicesToStart & EnabledService.WebVideo) == EnabledService.WebVideo;
                bool blnStartAxis = (ServicesToStart & EnabledService.Axis) == EnabledService.Axis;

                bool blnStartZK = (ServicesToStart & EnabledService.ZKBioSecurity) == EnabledService.ZKBioSecurity;
                bool blnStartZenitel = (ServicesToStart & EnabledService.Zenitel) == EnabledService.Zenitel;
                bool blnStartILoq = (ServicesToStart & EnabledService.ILoq) == EnabledService.ILoq;
                bool blnStartAlocity = (ServicesToStart & EnabledService.Alocity) == EnabledService.Alocity;
                

                // Each driver is added to RunningServices before StartDriver. One that throws is
                // still in the list, and the drivers after it are not started because control
                // jumps to the catch.
                if (blnStartOpenSdk == true)
                {
                    service = new DalleMex.Z9SDK.DrateLixDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartTorus == true)
                {
                    service = new DalleMex.Torus.TorusDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartAssaDsr == true)
                {
                    service = new DalleMex.AssaDSR.AssaDSRDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartMilestone == true)
                {
                    service = new DalleMex.Milestone.MilestoneDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartWebVideo == true)
                {
                    service = new DalleMex.Video.WebVideoDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartAxis == true)
                {
                    service = new DalleMex.Axis.AxisDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartZK == true)
                {
                    service = new DalleMex.ZK.ZKBioSecurityDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartZenitel == true)
                {
                    service = new DalleMex.Zenitel.ZenitelDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartILoq == true)
                {
                    service = new DalleMex.iLoq.ILoqDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                if (blnStartAlocity == true)
                {
                    service = new DalleMex.Alocity.AlocityDriver();
                    RunningServices.Add(service);
                    service.StartDriver();
                }

                // The last driver in the start order wins. If no flag was set, service is null, so
                // this line throws into the catch and the stop watcher is never started.
                DriverName = service.DriverName;

                // The watcher blocks in a polling loop, so it runs on a separate task instead of
                // holding up OnStart.
                Task.Factory.StartNew(() => { StopServiceWatcher(); });


            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }

        }


        protected override void OnStop()
        {
            try
            {
                Logger.Warn("Stopping ServiceRunner...");
                base.OnStop();
                // The heartbeat would set the Drivers status back to 1 after the drivers' stop.
                UpdateDriverTimeTimer?.Change(Timeout.Infinite, Timeout.Infinite);

                // Drivers are stopped in parallel, and WaitAll gives them at most 10 seconds
                // together. After that OnStop continues even if some are still stopping.
                List<Task> tasks = new List<Task>();
                foreach (UBaseService service in this.RunningServices)
                {
                    Logger.Warn("Stopping " + service.GetType().Name + " driver...");

                    tasks.Add(Task.Factory.StartNew(() => { service.StopDriver(); }));
                }

                Task.WaitAll(tasks.ToArray(), 10000);

                Logger.Warn("ServiceRunner Stopped.");
                // Set last, so the loops that poll it end only after the drivers were stopped or
                // the wait timed out.
                StopService = true;
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Used in console mode for easier debugging when running from Visual Studio.  Since the service architecture has
        /// to have the OnStart and OnStop overriden and called directly for testing purposes, this is used to auto-call the
        /// methods from the main program thread.
        /// </summary>
        public void TestStartup(string[] args)
        {
            OnStart(args);

            // ESC is read on a separate task while this thread polls StopService every 5 seconds;
            // once the flag is set, the stop event is sent.
            Task.Factory.StartNew(() => { WaitForStopKey(); });

            while (StopService == false)
            {
                Thread.Sleep(5000);
            }

            DriverStop();
            Logger.Info("Exiting TestStartup()...");
        }

        /// <summary>
        /// Will block until ESC is pressed.  Used in TestStartup() to break out and call OnStop for application cleanup
        /// </summary>
        private void WaitForStopKey()
        {
            // Console.ReadKey blocks, so a StopService set elsewhere is only seen after the next
            // key press.
            ConsoleKeyInfo keyPressed;
            do
            {
                keyPressed = Console.ReadKey();

            } while ((keyPressed.Key != ConsoleKey.Escape) && StopService == false);

            if (keyPressed.Key == ConsoleKey.Escape)
            {
                Logger.Info("Stop has been initiated via console.");
            }
            else
            {
                Logger.Info("Stop triggered somewhere else.");
            }

            StopService = true;
            Thread.Sleep(5000);
        }

        /// <summary>
        /// Loops while this runner is not stopping and at least one driver has StopService false.
        /// An empty RunningServices ends it at once, and with two drivers it waits until both have
        /// stopped themselves.
        /// </summary>
        public void StopServiceWatcher()
        {
            Logger.Warn("Executing Watcher for StopService()...");
            while (StopService == false && RunningServices.Any(x => x.StopService == false))
            {
                Thread.Sleep(1000);
            }
            Logger.Warn(string.Format("Exiting Service... ServiceRunner.StopService={0}; RunningServices={1}", StopService, RunningServices.Any(x => x.StopService == false)));
            foreach (UBaseService service in RunningServices)
            {
                Logger.Warn(string.Format("{0} -  StopService = {1}", service.DriverName, service.StopService));
            }

            // In service mode this also triggers OnStop. Under mono-service (its hook RunService set) Stop() runs only
            // OnStop and the host waits on: it stops the service and ends the process on SIGTERM.
            if (typeof(ServiceBase).GetField("RunService", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic)?.GetValue(null) != null)
                kill(System.Diagnostics.Process.GetCurrentProcess().Id, 15);
            else
                Stop();
        }

        /// <summary>
        /// libc kill, used only on the path where the RunService hook is set.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("libc")]
        private static extern int kill(int pid, int sig);

        /// <summary>
        /// Update time with a slower than normal update.  This is used mostly for diagnostice purposes.
        /// </summary>
        protected void UpdateDriverTime(object placeholder)
        {
            try
            {
                foreach (UBaseService driver in RunningServices)
                {
                    driver.UpdateDriverTime(DateTime.Now);
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
            finally
            {
                UpdateDriverTimeTimer.Change(5000, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Signal the Driver Manager that there is an event.
        /// </summary>
        protected void OnDriverEventAvailable(EventArgs e)
        {
            // The null check keeps this from throwing when no handler is subscribed.
            if (DriverEventAvailable != null)
            {
                DriverEventAvailable(this, e);
            }

        }

        protected void ProcessCommandFile(object placeholder)
        {
        }

        /// <summary>
        /// Reads the commands from the custom database located within SQL Express or optionally MariaDB.  Commands are read by driver Id
        /// and then executed via the executeCommand() method.
        /// 
        /// Timer that calls read must be restarted if reading commands out of sql server express.
        /// </summary>
        protected void ServiceRunnerProcessCommandFromDatabase(object placeholder)
        {           
            try
            {
                using (var connection = DbFactory.CreateConnection())
                {
                    using (var cmd = DbFactory.CreateCommand())
                    {
                        using (var dataAdapter = DbFactory.CreateDataAdapter())
                        {
                            connection.ConnectionString = DBConnString;
                            cmd.Connection = connection;
                            // Each statement on this connection may run at most 20 seconds.
                            cmd.CommandTimeout = 20;
                            connection.Open();
                            // Must run before the SELECT so the query executes under the
                            // application role when one is configured.
                            SetAppRole(cmd);


                            dataAdapter.SelectCommand = cmd;
                            // DriverId is written as a quoted literal, so rows match on Address
                            // text equal to the id, for example '7'.
                            cmd.CommandText = string.Format("SELECT * from controller_commands where Address = '{0}'", DriverId);
                            
                            DataTable dt = new DataTable();
                            // Loads every queued row for this driver at once; they are all run
                            // before any is deleted.
                            dataAdapter.Fill(dt);
                            StringBuilder commandIds = new StringBuilder();
                            try
                            {
                                if (dt.Rows.Count == 0)
                                {
                                    // The return still passes through the outer finally, so the
                                    // timer is re-armed with no DELETE issued.
                                    return;
                                }

                                foreach (DataRow row in dt.Rows)
                                {
                                    try
                                    {
                                        List<string> commands = new List<string>();

                                        // A NULL cmd cannot be cast to string; the exception is
                                        // logged by the catch below.
                                        string serializedCommands = (string)row["cmd"];
                                            commands.Add(serializedCommands);
                                        if (commands.Count > 0)
                                        {
                                            ExecuteCommand(commands);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.Error(ex);
                                    }
                                    // Ids are gathered even when ExecuteCommand fails, as it logs
                                    // internally, or the row has no cmd (logged above), so each
                                    // read row is deleted and the rows after it still run.
                                    commandIds.Append(row["id"]?.ToString() + ",");
                                }
                            }
                            catch
                            {

                            }
                            try
                            {
                                // Drops the trailing comma, for example "5,9," becomes "5,9" and
                                // the DELETE targets IN (5,9). On an empty builder Remove throws
                                // and the catch skips the DELETE.
                                commandIds.Remove(commandIds.Length - 1, 1);
                                cmd.CommandText = string.Format($@"DELETE FROM controller_commands WHERE ID IN ({commandIds.ToString()})");
                                cmd.ExecuteNonQuery();
                            }
                            catch
                            {

                            }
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
                // Runs after the poll, even after the early return or a failed connection, so
                // polling continues every DATABASE_POLL_DELAY.
                DatabaseCommandWatcherTimer.Change(UCommon.UConstants.DATABASE_POLL_DELAY, Timeout.Infinite);
            }
        }

        /// <summary>
        /// executeCommand() will take a string, split the line using the space character and perform an action based
        /// upon what the first string token of the line is.  The options are:  fin or driver.
        ///     fin = stops the drivers and the service
        ///     driver = (start|stop) driver number
        /// </summary>
        protected void ExecuteCommand(List<string> commandData)
        {
            try
            {
                foreach (string line in commandData)
                {
                    // Split on single spaces, so "driver start 22000" gives commands[1] = "start"
                    // and commands[2] = "22000". Missing tokens throw into the outer catch, and
                    // the remaining lines are dropped.
                    string[] commands = line.Split(' ');
                    switch (commands[0])
                    {
                        case "fin":
                        {
                            // Sends the stop event first, then sets StopService so
                            // StopServiceWatcher stops the host.
                            DriverStop();
                            StopService = true;
                            break;
                        }
                        case "driver":
                        {
                            int driver = int.Parse(commands[2]);
                            string operation = commands[1].ToLower();
                            UBaseService ss = null;
                            Type targetType = null;
                            switch (driver)
                            {
                                // Only driver number 22000 maps to a type; any other number leaves
                                // targetType and ss null.
                                case 22000:
                                    {
                                        targetType = typeof(DalleMex.Z9SDK.DrateLixDriver);
                                        ss = this.RunningServices.FirstOrDefault(x => x.GetType() == targetType);
                                    }
                                    break;
                                default:
                                    break;
                            }
                            switch (operation)
                            {
                                case "start":
                                    if(ss!=null)
                                    {
                                        // The driver is already running, so this line is skipped
                                        // and no second instance is created.
                                        continue;
                                    }
                                    // Unlike OnStart, the driver is added to RunningServices only
                                    // after StartDriver returns.
                                    UBaseService service  = Activator.CreateInstance(targetType) as UBaseService;
                                    service.StartDriver();
                                    RunningServices.Add(service);
                                    break;
                                case "stop":
                                    if (ss != null)
                                    {
                                        // Stopped first, then removed, so the heartbeat no longer
                                        // stamps it.
                                        ss.StopDriver();
                                        RunningServices.Remove(ss);
                                    }
                                    break;
                            }
                            break;
                        }
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// components is created only by InitializeComponent; it is disposed here, then the
        /// ServiceBase resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Sends a stop to all children drivers in a custom event format.
        /// </summary>
        protected void DriverStop()
        {
            UEventArgs logoutEvent = new UEventArgs();
            logoutEvent.EventCode = "HS002";
            logoutEvent.Source = UCommon.EventSource.System;
            logoutEvent.EventTime = DateTime.Now;
            logoutEvent.ControllerID = (uint)DriverId;
            ProcessSingleEvent(logoutEvent);
        }

        /// <summary>
        /// processSingleEvent is used for diagnostic purposes or to manually log an event outside the usual driver[99] processes.
        /// Events are saved straight to the Event database.  This method is not intended to be used in lieu of standard driver processes.
        /// </summary>
        protected void ProcessSingleEvent(UEventArgs msg)
        {
          
        }

        /// <summary>
        /// Method required for building installer.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "Jalbelix Corporation - Access Control Driver";
        }

        /// <summary>
        /// Runs only for SQL Server with SqlAppRole nonzero. Callers pass the command they will
        /// reuse and set their own CommandText afterwards.
        /// </summary>
        protected void SetAppRole(DbCommand cmd)
        {
            if (SqlAppRole != 0 && DBType == UCommon.Enum.DatabaseType.SqlServer)
            {
                try
                {
                    cmd.CommandText = "EXEC sp_setapprole @rolename, @password";
                    AddParameter(cmd, "@rolename", DBAppUsername);
                    AddParameter(cmd, "@password", DBAppPassword);

                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    var message = ex.Message;
                }
                finally
                {
                    // Clearing in finally keeps @rolename and @password off the caller's next
                    // statement on the same command, whether or not sp_setapprole succeeded.
                    cmd.Parameters.Clear();
                }
            }
        }

        /// <summary>
        /// A null value is stored as DBNull.Value, which ADO.NET providers require in order to send
        /// SQL NULL.
        /// </summary>
        private static void AddParameter(DbCommand cmd, string name, object value)
        {
            DbParameter parameter = cmd.CreateParameter();
            parameter.ParameterName = name;
            parameter.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(parameter);
        }

        /// <summary>
        /// Creates the DrateLix Control data directory within the localPath/Data.
        /// A subdirectory is created by driver id for unique data storage.
        /// </summary>
        protected void EnsureDataDirectory()
        {
            LocalDriverPath = string.Format(@"{0}\{1}\{2}", UCommon.UConstants.LocalPath, @"Data\Drivers", DriverId);

            if (!Directory.Exists(LocalDriverPath))
            {
                Directory.CreateDirectory(LocalDriverPath);
            }

            if (!Directory.Exists(string.Format(@"{0}\{1}", LocalDriverPath, @"CBuffer")))
            {
                Directory.CreateDirectory(string.Format(@"{0}\{1}", LocalDriverPath, @"CBuffer"));
            }

            if (!Directory.Exists(string.Format(@"{0}\{1}", LocalDriverPath, @"Data")))
            {
                Directory.CreateDirectory(string.Format(@"{0}\{1}", LocalDriverPath, @"Data"));
            }

            if (!Directory.Exists(string.Format(@"{0}\{1}", LocalDriverPath, @"Status")))
            {
                Directory.CreateDirectory(string.Format(@"{0}\{1}", LocalDriverPath, @"Status"));
            }

            if (!Directory.Exists(string.Format(@"{0}\{1}", LocalDriverPath, @"Commands")))
            {
                Directory.CreateDirectory(string.Format(@"{0}\{1}", LocalDriverPath, @"Commands"));
            }

            if (!Directory.Exists(string.Format(@"{0}\{1}", LocalDriverPath, @"Events")))
            {
                Directory.CreateDirectory(string.Format(@"{0}\{1}", LocalDriverPath, @"Events"));
            }

            if (!Directory.Exists(string.Format(@"{0}\{1}", LocalDriverPath, @"Status")))
            {
                Directory.CreateDirectory(string.Format(@"{0}\{1}", LocalDriverPath, @"Status"));
            }
        }
    }
}
