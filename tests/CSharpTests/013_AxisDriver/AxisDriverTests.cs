using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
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
    /// <summary>
    /// Program 013's runner (ServiceRunner for the Axis flag, number 26000) on drivers row 1300 of this host, controller 1300.1
    /// pointing at the A1001 stand-in over HTTPS with digest auth (PKCS#12 made with openssl, -legacy so Mono reads it).
    /// </summary>
    public class AxisDriverTests
    {
        const string Commands = "/var/lib/is2000/Data/Drivers/1300/Commands";

        static object Sql(string sql, object p = null)
        {
            using (var c = new MySqlConnection("Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000"))
            using (var cmd = new MySqlCommand(sql, c))
            {
                c.Open();
                cmd.Parameters.AddWithValue("@p", p);
                return cmd.ExecuteScalar();
            }
        }

        static bool WaitFor(Func<bool> done, int seconds = 40)
        {
            for (int i = 0; i < seconds * 5; i++) { if (done()) return true; Thread.Sleep(200); }
            return done();
        }

        static long Events(string code) => Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address LIKE '1300.1%' AND event_id = @p", code));

        internal static X509Certificate2 MakeCertificate()
        {
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "axis013-" + Guid.NewGuid().ToString("N"))).FullName;
            foreach (var args in new[] { "req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -subj /CN=127.0.0.1",
                "pkcs12 -export -legacy -inkey k.pem -in c.pem -out dev.pfx -passout pass:" })
                using (var p = Process.Start(new ProcessStartInfo("openssl", args) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardError = true }))
                    p.WaitForExit();
            return new X509Certificate2(Path.Combine(dir, "dev.pfx"), "");
        }

        [Fact]
        public void RunnerBringsTheControllerOnline_DownloadsUsersAndUnlocks_AndRecordsDeviceEvents()
        {
            int port = 18314;
            Sql(@"DELETE FROM drivers WHERE driver_id = 1300 OR (driver_type = '26000' AND computer_name = @p);
                INSERT INTO drivers (driver_id, computer_name, driver_type, description) VALUES (1300, @p, '26000', 'Axis driver 013');
                DELETE FROM controllers WHERE driver_id = 1300; DELETE FROM sub_controllers WHERE address LIKE '1300.%'; DELETE FROM events WHERE address LIKE '1300%';
                DELETE FROM hardware_properties WHERE address LIKE '1300.%'; DELETE FROM controller_commands WHERE address LIKE '1300%';" +
                $@"INSERT INTO controllers (address, driver_id, controller_address, controller_type, poll, EC_1_Name, baud_rate, password, sub_controller_type)
                   VALUES ('1300.1', 1300, 1, 26000, 1, '127.0.0.1', {port}, 'pass13', 29100);
                INSERT INTO sub_controllers (address, controller_address, sub_controller_address, sub_controller_type, poll) VALUES ('1300.1.0', '1300.1', 0, 29100, 1);
                REPLACE INTO personnel (id, first_name, last_name, name, user_flag, modified_date) VALUES (1318, 'Ada', 'Axis', 'Axis, Ada', 1, NOW());
                DELETE FROM credentials WHERE id = 1318; INSERT INTO credentials (id, record_id, record_number, credential_number, facility_code, mobile) VALUES (1318, 1318, 1, '13131', '0', 0);
                REPLACE INTO regions (address, region_id) VALUES ('1300.1', 1300); DELETE FROM acl WHERE region_id = 1300;
                INSERT INTO acl (acl_id, region_id, device_address, time_schedule) VALUES (5, 1300, '1300.1.0.R1', 3); REPLACE INTO acl_descriptions VALUES (1300, 5, 'Axis staff');
                DELETE FROM timeschedules WHERE region_id = 1300; DELETE FROM holidays WHERE region_id = 1300; INSERT INTO holidays VALUES (1300, 1, '2026-12-25', 0, 1);
                INSERT INTO timeschedules (region_id, timeschedule_id, `interval`, begin_time, end_time, holiday, description) VALUES (1300, 3, 1, 800, 1700, 1, 'Office')",
                Environment.MachineName);
            var device = new AxisDeviceStandIn(port, "root", "pass13") { Certificate = MakeCertificate() };
            device.Start();
            var runner = new ServiceRunner(EnabledService.Axis, 26000);
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
            try
            {
                // Past the licence check the controller comes online (serial, doors and access points read).
                Assert.True(WaitFor(() => Events("PO001") > 0));
                Assert.Equal("ACCC8E000001", Sql("SELECT serial_number FROM controllers WHERE address = '1300.1'"));

                // Schedule 3 (with its holiday exception), access level 5 (reader R1, schedule 3) and the user holding it reach the device.
                var user = Enumerable.Repeat("0", 48).ToArray();
                user[0] = "304"; user[1] = "1318"; user[2] = "1"; user[3] = "1"; user[4] = "13131"; user[6] = "\"1234\""; user[7] = "5";
                File.WriteAllText(Path.Combine(Commands, "dl013.cm0"), string.Join("\n", "1103 0 1 3 0 1 127 0 1439", "1106 0 1", "fullacl 1", string.Join(" ", user)) + "\n");
                Assert.True(WaitFor(() => { lock (device.Stored) return device.Stored.ContainsKey("Credential") && device.Stored["Credential"].ContainsKey("1318"); }), string.Join(";", device.Seen));
                lock (device.Stored)
                {
                    Assert.Contains("time_schedule_3", device.Stored["Schedule"].Keys);
                    Assert.Contains("20261225", device.Stored["Schedule"]["holiday_time_schedule_3"].Value);
                    Assert.Contains("Access_Level_5", device.Stored["AccessProfile"].Keys);
                    Assert.Contains("CardNr13131", device.Stored["Credential"]["1318"].Value);
                }
                Assert.True(WaitFor(() => Events("SE064") > 0 && Events("SE068") > 0));

                // A momentary unlock of door 1 (AccessDoor), then reader mode 5 (card and PIN) sets the reader's profiles.
                File.WriteAllText(Path.Combine(Commands, "unlock013.cm0"), "311 1 1\n");
                Assert.True(WaitFor(() => { lock (device.Seen) return device.Seen.Contains("soap AccessDoor"); }), string.Join(";", device.Seen));
                File.WriteAllText(Path.Combine(Commands, "mode013.cm0"), "308 1 1 5\n");
                Assert.True(WaitFor(() => Events("RI007") > 0));

                // An event in the device's log (casing opened) is fetched and recorded.
                device.Log("{\"KeyValues\":[{\"Key\":\"topic0\",\"Value\":\"Device\"},{\"Key\":\"topic1\",\"Value\":\"Casing\"},{\"Key\":\"topic2\",\"Value\":\"Open\"},{\"Key\":\"Open\",\"Value\":\"1\"}]}");
                Assert.True(WaitFor(() => Events("PO011") == 1));

                // Hardware download (input, relay, reader, door 0 on them; no "partial": the panel is cleared first) reaches the device (SE060 on the driver).
                var door = Enumerable.Repeat("0", 38).ToArray();
                door[0] = "115"; door[11] = "5"; door[15] = "10"; door[16] = door[17] = door[18] = door[19] = "-1";
                File.WriteAllText(Path.Combine(Commands, "hw013.cm0"), string.Join("\n", "110 0 1 0 0 1 0 0", "111 0 1 0 0 1", "112 0 1 0 0 R1 0 0 0", string.Join(" ", door)) + "\n");
                Assert.True(WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address = '1300' AND event_id = @p", "SE060")) > 0));
                lock (device.Seen) Assert.Contains("soap RemoveAccessPoint", device.Seen);
                lock (device.Stored) Assert.Contains("ACCC8E000001_Door_0", device.Stored["AccessPoint"].Values.Select(a => (string)a.Elements().First(e => e.Name.LocalName == "Entity")));
            }
            finally
            {
                typeof(ServiceBase).GetMethod("OnStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, null);
                device.Stop();
            }
        }
    }
}
