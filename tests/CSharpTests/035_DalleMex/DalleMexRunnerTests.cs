/*
 * Holds the shared helpers and the runner tests. StartRunner rewrites the drivers row for one id
 * on this machine and clears that id's states and pending commands. It then builds a ServiceRunner
 * and calls ServiceBase.OnStart through reflection, so the service runs inside the test process.
 * Fin queues `fin` and waits until no command row remains at the driver's address. Sql and Scalar
 * each open a fresh connection with the fixed Db string, and Sql binds its single optional
 * argument to @p. Each test seeds rows, starts one runner, polls with WaitFor, and cleans up in
 * finally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceProcess;
using DalleMex;
using MySqlConnector;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Host;
using Xunit;

namespace CSharpTests.DalleMex035
{
    /// <summary>
    /// The driver programs' runner (005 Milestone, 012 web video, DalleMex Torus/ILoq) on drivers rows 35-38 of this host,
    /// each against its stand-in; `fin` in controller_commands stops it. UBaseService.DriverId and the managers are static,
    /// so one runner per driver type per process, and the web video command goes through the driver's own command folder.
    /// </summary>
    public class DalleMexRunnerTests
    {
        /// <summary>
        /// The one connection string every helper in both files uses.
        /// </summary>
        internal const string Db = "Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000";

        /// <summary>Drivers row <paramref name="id"/> of this host for the program's number, then the runner's OnStart.</summary>
        internal static ServiceRunner StartRunner(EnabledService flag, int number, int id, int port = 0)
        {
            // Deletes every row of the same driver_type or the same id, so exactly one drivers row
            // matches afterwards. Example: StartRunner(EnabledService.ILoq, 88888, 38) removes
            // type '88888' and id 38, then inserts (38, this host, '88888', 0, 'DalleMex 38').
            // Only computer_name is bound through @p.
            Sql($@"DELETE FROM drivers WHERE driver_type = '{number}' OR driver_id = {id};
                INSERT INTO drivers (driver_id, computer_name, driver_type, tcp_listen_port, description) VALUES ({id}, @p, '{number}', {port}, 'DalleMex {id}');
                DELETE FROM states WHERE address = '{id}'; DELETE FROM controller_commands WHERE address = '{id}' OR address LIKE '{id}.%'", Environment.MachineName);
            var runner = new ServiceRunner(flag, number);
            // OnStart is protected, so it is found with NonPublic | Instance and invoked with an
            // empty argument array.
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
            return runner;
        }

        /// <summary>
        /// The Milestone overload: drivers row 35 with type 30302 and the given listen port.
        /// </summary>
        static ServiceRunner StartRunner(int port) => StartRunner(EnabledService.MilestoneDriver, 30302, 35, port);

        internal static bool Fin(int id = 35)
        {
            Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('{id}', 'fin')");
            // Counts only rows at exactly '{id}', so the wait ends when the fin row and any
            // earlier rows at that address are gone. Rows under '{id}.%' are not counted. Returns
            // false after 30 s.
            return ACPluginHost.WaitFor(() => Convert.ToInt32(Scalar($"SELECT COUNT(*) FROM controller_commands WHERE address = '{id}'")) == 0, 30000);
        }

        [Fact]
        public void MilestoneRunner_ServesTheAcmPlugin_UpdatesDriverTime_AndStopsOnFin()
        {
            // The same port goes into drivers.tcp_listen_port and into the plugin's connection
            // settings.
            int port = FreePort();
            // REPLACE lets a rerun overwrite rows a failed run left behind.
            Sql(@"REPLACE INTO controllers (address, driver_id, controller_type, description, dialect, cstatus) VALUES ('35.1', 35, 26000, 'DalleMex Axis', 0, 1);
                REPLACE INTO sub_controllers (address, controller_address, description, sub_controller_type) VALUES ('35.1.1', '35.1', 'DalleMex Sub', '26100');
                REPLACE INTO devices (address, sub_controller_address, description, device_type) VALUES ('35.1.1.D1', '35.1.1', 'DalleMex Door', 'Door');
                REPLACE INTO personnel (id, first_name, last_name) VALUES (35035, 'Dalle', 'Mex')");
            StartRunner(port);
            try
            {
                using (var host = ACPluginHost.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyteDex.dll"),
                    new Dictionary<string, string> { { "address", "127.0.0.1" }, { "port", port.ToString() } }))
                {
                    // The link's start-up (identification, holder list) comes before the host fetches the configuration.
                    Assert.True(ACPluginHost.WaitFor(() => host.System.CredentialHolderManager.GetCredentialHolder("35035") != null, 40000));
                    // Each unit is reduced to "Id:InstanceTypeId", for example "35.1:Controller",
                    // so the seeded rows can be matched as strings.
                    var units = host.FetchConfiguration(30000).ACElements.OfType<ACUnit>().Select(u => u.Id + ":" + u.InstanceTypeId).ToList();
                    Assert.Contains("35.1:Controller", units);
                    Assert.Contains("35.1.1.D1:Door", units);
                }
                // StartRunner deleted the states row for '35', so a non-null state shows the
                // runner has written it since.
                Assert.True(ACPluginHost.WaitFor(() => Scalar("SELECT state FROM states WHERE address = '35'") != null, 30000));
                Assert.Equal(1, Convert.ToInt32(Scalar("SELECT status FROM drivers WHERE driver_id = 35")));
            }
            finally
            {
                // If this assertion throws, the row cleanup on the next line is skipped.
                Assert.True(Fin());
                Sql("DELETE FROM devices WHERE address = '35.1.1.D1'; DELETE FROM sub_controllers WHERE address = '35.1.1'; DELETE FROM controllers WHERE address = '35.1'; DELETE FROM personnel WHERE id = 35035");
            }
        }

        [Fact]
        public void Runner_DeletesACommandRowWithoutCmd_AndStillTakesTheFinAfterIt()
        {
            StartRunner(FreePort());
            // A row with a NULL cmd at the same address ahead of the fin. Fin returns true only if
            // both rows are gone.
            Sql("INSERT INTO controller_commands (address, cmd) VALUES ('35', NULL)");
            Assert.True(Fin());
        }

        [Fact]
        public void WebVideoRunner_LogsInToTheVms_AndListsItsCameras()
        {
            using (var vms = new VmsRest.VmsServer(0, "admin", "pw"))
            {
                // The returned server id is later matched against sub_controllers.comms_setup.
                string server = vms.AddServer("NVR 36");
                vms.AddCamera(server, "Lobby", "XNO-36");
                StartRunner(EnabledService.WebVideoDriver, 30300, 36);
                try
                {
                    // A controller added while the driver runs is taken up by `pol <id> 1` in a command file of the driver.
                    Sql($@"REPLACE INTO controllers (address, driver_id, controller_address, EC_1_Name, model, card_format1, password, port2, description)
                        VALUES ('36.1', 36, 1, '127.0.0.1', 'Wisenet', 'admin', 'pw', {vms.Port}, 'VMS 36')");
                    // The command file for the controller seeded just above.
                    File.WriteAllText(Path.Combine(UCommon.UConstants.LocalPath, "Data", "Drivers", "36", "Commands", "pol.cm0"), "pol 1 1\r\n");
                    Assert.True(ACPluginHost.WaitFor(() => Scalar("SELECT description FROM devices WHERE address = '36.1.0.C1' AND device_type = 'Camera'") as string == "Lobby", 45000));
                    Assert.Equal("NVR 36", Scalar($"SELECT description FROM sub_controllers WHERE address = '36.1.0' AND comms_setup = '{server}'"));
                    // Exactly one login: repeated logins while listing would fail the test.
                    Assert.Equal(1, vms.Logins);
                }
                finally
                {
                    Fin(36);
                    Sql("DELETE FROM devices WHERE address LIKE '36.1.%'; DELETE FROM sub_controllers WHERE address LIKE '36.1.%'; DELETE FROM controllers WHERE address = '36.1'; DELETE FROM hardware_properties WHERE address = '36.1'");
                }
            }
        }

        [Fact]
        public void TorusRunner_AddsTheCloudsNewCabinet()
        {
            using (var cloud = new TorusCloud.CloudServer(FreePort()))
            {
                string torusId = cloud.AddCabinet("Cabinet 37", 2);
                Sql("DELETE FROM devices WHERE address LIKE '37.%'; DELETE FROM sub_controllers WHERE address LIKE '37.%'; DELETE FROM controllers WHERE address LIKE '37.%';" +
                    "DELETE FROM hardware_properties WHERE address LIKE '37%'; INSERT INTO hardware_properties (address, propname, stringval) VALUES ('37', 'TorusApiEndpoint', @p)", cloud.Endpoint);
                StartRunner(EnabledService.Torus, 5678, 37);
                try
                {
                    // Checked without waiting, so the cabinet must already be stored by the time
                    // OnStart returns.
                    Assert.Equal("Cabinet 37|29000|TORUS 2", Scalar("SELECT CONCAT(description, '|', controller_type, '|', model) FROM controllers WHERE address = '37.0'"));
                    // The driver stores the cloud id in lower case.
                    Assert.Equal(torusId.ToLower(), Scalar("SELECT stringval FROM hardware_properties WHERE address = '37.0' AND propname = 'TorusId'"));
                    // Five devices under the cabinet's sub-controller 37.0.0.
                    Assert.Equal(5L, Scalar("SELECT COUNT(*) FROM devices WHERE sub_controller_address = '37.0.0'"));
                }
                finally
                {
                    Fin(37);
                    Sql("DELETE FROM devices WHERE address LIKE '37.%'; DELETE FROM sub_controllers WHERE address LIKE '37.%'; DELETE FROM controllers WHERE address LIKE '37.%'; DELETE FROM hardware_properties WHERE address LIKE '37%'");
                }
            }
        }

        [Fact]
        public void TorusRunner_AddsTheNewCabinet_AfterAKnownOneWithAnUnknownTimeZone()
        {
            using (var cloud = new TorusCloud.CloudServer(FreePort()))
            {
                // The known cabinet is given a time zone name the driver cannot resolve.
                string knownId = cloud.AddCabinet("Cabinet 327", 1, "Nowhere/Unknown");
                cloud.AddCabinet("Cabinet 327 New", 1);
                Sql("DELETE FROM devices WHERE address LIKE '327.%'; DELETE FROM sub_controllers WHERE address LIKE '327.%'; DELETE FROM controllers WHERE address LIKE '327.%';" +
                    "DELETE FROM hardware_properties WHERE address LIKE '327%'; INSERT INTO hardware_properties (address, propname, stringval) VALUES ('327', 'TorusApiEndpoint', @p);" +
                    "INSERT INTO controllers (address, driver_id, controller_address, controller_type, description) VALUES ('327.0', 327, 0, 29000, 'Cabinet 327')", cloud.Endpoint);
                // Lower-cased to match how the driver stores TorusId, as the cabinet test above
                // shows.
                Sql("INSERT INTO hardware_properties (address, propname, stringval) VALUES ('327.0', 'TorusId', @p)", knownId.ToLower());
                StartRunner(EnabledService.Torus, 5678, 327);
                try
                {
                    // The known cabinet's time zone is skipped; the cabinets after it are still taken up.
                    Assert.Equal("Cabinet 327 New", Scalar("SELECT description FROM controllers WHERE address = '327.1'"));
                }
                finally
                {
                    Fin(327);
                    Sql("DELETE FROM devices WHERE address LIKE '327.%'; DELETE FROM sub_controllers WHERE address LIKE '327.%'; DELETE FROM controllers WHERE address LIKE '327.%';" +
                        "DELETE FROM hardware_properties WHERE address LIKE '327%'; DELETE FROM drivers WHERE driver_id = 327; DELETE FROM states WHERE address LIKE '327%'");
                    DriverProgramTests.DeleteDataFolder(327);
                }
            }
        }

        [Fact]
        public void ILoqRunner_ListsTheCloudsLocksAsSubControllers()
        {
            // The driver logs in with the service code and user it sets for every controller.
            using (var cloud = new ILoqCloud.CloudServer(FreePort(), "<service-code>", "Alex.Sample", "<password>"))
            {
                cloud.AddLock(3800038, "Store Room");
                Sql("DELETE FROM devices WHERE address LIKE '38.%'; DELETE FROM sub_controllers WHERE address LIKE '38.%';" +
                    "REPLACE INTO controllers (address, driver_id, controller_address, controller_type, EC_1_Name, poll, dialect) VALUES ('38.1', 38, 1, 88888, @p, 1, 1)", cloud.ServerUri);
                StartRunner(EnabledService.ILoq, 88888, 38);
                try
                {
                    // Polls for sub-controller 38.1.1 carrying the lock's serial and the
                    // description "Lock " plus the lock's name.
                    Assert.True(ACPluginHost.WaitFor(() => Scalar("SELECT description FROM sub_controllers WHERE address = '38.1.1' AND serial_number = '3800038'") as string == "Lock Store Room", 30000));
                    // The lock sub-controller is given two devices.
                    Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM devices WHERE sub_controller_address = '38.1.1'"));
                }
                finally
                {
                    Fin(38);
                    Sql("DELETE FROM devices WHERE address LIKE '38.%'; DELETE FROM sub_controllers WHERE address LIKE '38.%'; DELETE FROM controllers WHERE address = '38.1'");
                }
            }
        }

        internal static int FreePort()
        {
            // Port 0 makes the OS pick a free loopback port, read back from LocalEndpoint. The
            // listener stops before returning, so the port is only known free at that moment.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        internal static void Sql(string sql, object p = null)
        {
            using (var c = new MySqlConnection(Db))
            {
                c.Open();
                var cmd = new MySqlCommand(sql, c);
                // @p is always added, so statements that do not use it still run.
                cmd.Parameters.AddWithValue("@p", p);
                // One call runs a whole semicolon-separated script of several statements.
                cmd.ExecuteNonQuery();
            }
        }

        internal static object Scalar(string sql)
        {
            // Returns the first column of the first row, or null when there is none. COUNT(*)
            // comes back as a long, which is why callers compare with 2L or `is long`.
            using (var c = new MySqlConnection(Db)) { c.Open(); return new MySqlCommand(sql, c).ExecuteScalar(); }
        }
    }
}
