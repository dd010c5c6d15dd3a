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
    /// The 005 runner (Milestone flag, driver type 30302) on drivers row 35 of this host with a free ACM port: it updates
    /// the driver's time, serves 030's plug-in (in the host stand-in) the doors of an Axis controller 35.1, and stops on `fin`.
    /// </summary>
    public class DalleMexRunnerTests
    {
        internal const string Db = "Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000";

        static ServiceRunner StartRunner(int port)
        {
            Sql($@"DELETE FROM drivers WHERE driver_type = '30302' OR driver_id = 35;
                INSERT INTO drivers (driver_id, computer_name, driver_type, tcp_listen_port, description) VALUES (35, @p, '30302', {port}, 'DalleMex 35');
                DELETE FROM states WHERE address = '35'; DELETE FROM controller_commands WHERE address = '35'", Environment.MachineName);
            var runner = new ServiceRunner(EnabledService.MilestoneDriver, 30302);
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
            return runner;
        }

        static bool Fin()
        {
            Sql("INSERT INTO controller_commands (address, cmd) VALUES ('35', 'fin')");
            return ACPluginHost.WaitFor(() => Convert.ToInt32(Scalar("SELECT COUNT(*) FROM controller_commands WHERE address = '35'")) == 0, 30000);
        }

        [Fact]
        public void Runner_UpdatesDriverTime_AndStopsOnFin()
        {
            StartRunner(FreePort());
            Assert.True(ACPluginHost.WaitFor(() => Scalar("SELECT state FROM states WHERE address = '35'") != null, 30000));
            Assert.Equal(1, Convert.ToInt32(Scalar("SELECT status FROM drivers WHERE driver_id = 35")));
            Assert.True(Fin());
        }

        [Fact]
        public void MilestoneServer_ListsTheAxisDoorToThePlugin()
        {
            int port = FreePort();
            Sql(@"REPLACE INTO controllers (address, driver_id, controller_type, description, dialect, cstatus) VALUES ('35.1', 35, 26000, 'DalleMex Axis', 0, 1);
                REPLACE INTO sub_controllers (address, controller_address, description, sub_controller_type) VALUES ('35.1.1', '35.1', 'DalleMex Sub', '26100');
                REPLACE INTO devices (address, sub_controller_address, description, device_type) VALUES ('35.1.1.D1', '35.1.1', 'DalleMex Door', 'Door')");
            StartRunner(port);
            try
            {
                using (var host = ACPluginHost.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyteDex.dll"),
                    new Dictionary<string, string> { { "address", "127.0.0.1" }, { "port", port.ToString() } }))
                {
                    var units = host.FetchConfiguration(60000).ACElements.OfType<ACUnit>().Select(u => u.Id + ":" + u.InstanceTypeId).ToList();
                    Assert.Contains("35.1:Controller", units);
                    Assert.Contains("35.1.1.D1:Door", units);
                }
            }
            finally
            {
                Fin();
                Sql("DELETE FROM devices WHERE address = '35.1.1.D1'; DELETE FROM sub_controllers WHERE address = '35.1.1'; DELETE FROM controllers WHERE address = '35.1'");
            }
        }

        internal static int FreePort()
        {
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
                cmd.Parameters.AddWithValue("@p", p);
                cmd.ExecuteNonQuery();
            }
        }

        internal static object Scalar(string sql)
        {
            using (var c = new MySqlConnection(Db)) { c.Open(); return new MySqlCommand(sql, c).ExecuteScalar(); }
        }
    }
}
