using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.ServiceProcess;
using System.Threading;
using AxisDevice;
using DalleMex;
using MySqlConnector;
using Xunit;

namespace CSharpTests.AxisDriver013
{
    /// <summary>Program 013's runner on drivers row 1347 of this host, controller 1347.1 at the A1001 stand-in (door 1, reader R1) over HTTPS.</summary>
    public class AxisAccessLevelLineTests
    {
        static object Sql(string sql)
        {
            using (var c = new MySqlConnection("Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000"))
            using (var cmd = new MySqlCommand(sql, c))
            {
                c.Open();
                cmd.Parameters.AddWithValue("@host", Environment.MachineName);
                return cmd.ExecuteScalar();
            }
        }

        static bool Within(int seconds, Func<bool> done)
        {
            for (var end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(200)) if (done()) return true;
            return done();
        }

        [Fact]
        public void AccessLevelLine_ReachesTheReaderOfItsDoorIndex()
        {
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "axis013acl")).FullName;
            Process.Start(new ProcessStartInfo("bash", "-c \"openssl req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -subj /CN=127.0.0.1 2>/dev/null && openssl pkcs12 -export -legacy -inkey k.pem -in c.pem -out dev.pfx -passout pass:\"")
                { WorkingDirectory = dir, UseShellExecute = false }).WaitForExit();
            Sql(@"DELETE FROM drivers WHERE driver_id = 1347 OR (driver_type = '26000' AND computer_name = @host);
                INSERT INTO drivers (driver_id, computer_name, driver_type, description) VALUES (1347, @host, '26000', 'Axis driver 013');
                DELETE FROM controllers WHERE driver_id = 1347; DELETE FROM sub_controllers WHERE address LIKE '1347.%'; DELETE FROM events WHERE address LIKE '1347%';
                INSERT INTO controllers (address, driver_id, controller_address, controller_type, poll, EC_1_Name, baud_rate, password, sub_controller_type)
                   VALUES ('1347.1', 1347, 1, 26000, 1, '127.0.0.1', 18347, 'pass13', 29100);
                INSERT INTO sub_controllers (address, controller_address, sub_controller_address, sub_controller_type, poll) VALUES ('1347.1.0', '1347.1', 0, 29100, 1)");
            var device = new AxisDeviceStandIn(18347, "root", "pass13") { Certificate = new X509Certificate2(Path.Combine(dir, "dev.pfx"), "") };
            device.Start();
            var runner = new ServiceRunner(EnabledService.Axis, 26000);
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
            try
            {
                Assert.True(Within(40, () => Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address = '1347.1' AND event_id = 'PO001'")) > 0));
                // Level 5 holds door index 0 (sub 0, reader R1: the device's AccessPoint1) with schedule 3.
                File.WriteAllText("/var/lib/is2000/Data/Drivers/1347/Commands/acl013.cm0", "116 0 1 5 3\n");
                Assert.True(Within(40, () => { lock (device.Stored) return device.Stored.ContainsKey("AccessProfile") && device.Stored["AccessProfile"].ContainsKey("Access_Level_5"); }));
                lock (device.Stored)
                {
                    Assert.Contains("AccessPoint1", device.Stored["AccessProfile"]["Access_Level_5"].ToString());
                    Assert.Contains("time_schedule_3", device.Stored["AccessProfile"]["Access_Level_5"].ToString());
                }
            }
            finally
            {
                typeof(ServiceBase).GetMethod("OnStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, null);
                device.Stop();
                Sql("DELETE FROM drivers WHERE driver_id = 1347; DELETE FROM controllers WHERE driver_id = 1347; DELETE FROM sub_controllers WHERE address LIKE '1347.%'; DELETE FROM events WHERE address LIKE '1347%'");
            }
        }
    }
}
