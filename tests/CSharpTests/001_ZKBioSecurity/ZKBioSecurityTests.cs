using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using MySqlConnector;
using UCommon.Base;
using Xunit;

namespace CSharpTests.ZKBioSecurity001
{
    // Needs db/setup.sh (database IS2000, registry settings). Driver 202 (type 20000) on this host, one controllers row
    // 202.1 pointing at the ZKBioSecurity stand-in on 127.0.0.1:18099.
    public class ZKBioSecurityTests
    {
        internal static object Sql(string sql, params object[] values)
        {
            using (var c = new MySqlConnection("Server=127.0.0.1;Database=IS2000;UID=is2000;PWD=is2000"))
            using (var cmd = new MySqlCommand(sql, c))
            {
                c.Open();
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Checks done every 100 ms, seconds * 10 times (300 tries by default), then once more at
        /// the deadline. On timeout it returns false rather than throwing, so that Assert.True
        /// reports it.
        /// </summary>
        internal static bool WaitFor(Func<bool> done, int seconds = 30)
        {
            for (int i = 0; i < seconds * 10; i++) { if (done()) return true; Thread.Sleep(100); }
            return done();
        }

        internal static string UserLine(int credentialId, int controller, string card, int acl)
        {
            // Builds 48 space-separated fields, all "0" except fields 0 to 4, 6 and 7. For
            // example, UserLine(2018, 1, "54321", 5) gives 304 2018 1 1 54321 0 "1234" 5, followed
            // by 40 more zeros; field 6 keeps its double quotes.
            var f = Enumerable.Repeat("0", 48).ToArray();
            f[0] = "304"; f[1] = credentialId.ToString(); f[2] = controller.ToString(); f[3] = "1"; f[4] = card; f[6] = "\"1234\""; f[7] = acl.ToString();
            return string.Join(" ", f);
        }

        [Fact]
        public void DriverRegistersDoorsDownloadsCommandsAndRecordsTransactions()
        {
            // Removes every other type-20000 driver row and rewrites row 202 with this machine's
            // host name.
            Sql("DELETE FROM drivers WHERE driver_type = '20000'; REPLACE INTO drivers (driver_id, computer_name, driver_type, description) VALUES (202, @p0, '20000', 'ZK test')", Dns.GetHostName());
            Sql("DELETE FROM controllers WHERE address LIKE '202.%'; DELETE FROM sub_controllers WHERE address LIKE '202.%'; DELETE FROM devices WHERE address LIKE '202.%';" +
                "DELETE FROM hardware_properties WHERE address LIKE '202.%'; DELETE FROM events WHERE address LIKE '202.%'; DELETE FROM credentials WHERE record_id = 2018;" +
                "INSERT INTO controllers (address, driver_id, controller_address, poll, EC_1_IP_Address, port2, password, description) VALUES ('202.1', 202, 1, 1, '127.0.0.1', 18099, 'zk-test-token', 'ZK server');" +
                "REPLACE INTO personnel (id, first_name, last_name, name, user_flag, modified_date) VALUES (2018, 'Ada', 'Zed', 'Zed, Ada', 1, NOW());" +
                "INSERT INTO credentials (id, record_id, record_number, credential_number, facility_code, mobile) VALUES (2018, 2018, 1, '54321', '0', 0)");
            var server = new ZKBioSecurity.Server(18099, "zk-test-token", 2);
            server.Start();
            // Passing true lets Activator use a non-public constructor of the type loaded by name.
            var driver = (UBaseService)Activator.CreateInstance(typeof(DalleMex.ServiceRunner).Assembly.GetType("DalleMex.ZK.ZKBioSecurityDriver"), true);
            try
            {
                // Start: the door licence passes, the server's doors come online and become sub-controllers 1 and 2.
                driver.StartDriver();
                Assert.False(driver.StopService);
                Assert.True(WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM sub_controllers WHERE controller_address = '202.1'")) == 2));
                Assert.Equal("door2", Sql("SELECT serial_number FROM sub_controllers WHERE address = '202.1.2'"));
                Assert.True(WaitFor(() => server.MonitorCalls > 0));

                // Schedule 3, a holiday, access level 5 on door index 0 and 1 with schedule 3, and a user holding it.
                string commands = Path.Combine("/var/lib/is2000/Data/Drivers/202/Commands", "zk.cm0");
                File.WriteAllText(commands, string.Join("\n", "1103 0 1 3 0 1 127 0 1439", "1104 0 1 1 2025 12 25 0 1", "116 0 1 5 3 3", UserLine(2018, 1, "54321", 5)) + "\n");
                // Once the person exists, the test reads levels, timezones and holidays without
                // waiting further.
                Assert.True(WaitFor(() => server.Items("persons").Any(p => (string)p["pin"] == "2018")));
                var level = server.Items("levels").Single();
                Assert.Equal("ACL 005 TS003", (string)level["name"]);
                Assert.Equal("door1,door2", (string)level["doorIds"]);
                Assert.Equal("TimeSchedule3", (string)level["timeSegName"]);
                Assert.Contains(server.Items("timezones"), t => (string)t["name"] == "TimeSchedule3" && (string)t["interval1"]["mondayEnd"] == "23:59");
                Assert.Equal("2025-12-25", (string)server.Items("holidays").Single()["startDate"]);
                var person = server.Items("persons").Single();
                Assert.Equal("54321", (string)person["cardNo"]);
                Assert.Equal((string)level["id"], (string)person["accLevelIds"]);

                // Door command: a momentary unlock of door 1 (008's reader channel 2: sub 1, R1) opens it on the server; its transaction becomes an event.
                File.WriteAllText(commands, "311 1 2\n");
                // First() is door1, since Items keeps creation order; remoteOpenById sets relay to
                // "1" and adds a transaction with event number 8.
                Assert.True(WaitFor(() => (string)server.Items("doors").First()["relay"] == "1"));
                Assert.True(WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address = '202.1.1.R1' AND event_id = 'OO006'")) == 1));

                // An unknown card at door 2 is refused by the server and recorded as not in the database.
                var swipe = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:18099/standin/swipe?doorId=door2&cardNo=999");
                swipe.Method = "POST";
                // The zero length is sent explicitly so that the listener does not refuse the POST
                // with 411 before the handler runs.
                swipe.ContentLength = 0;
                swipe.GetResponse().Close();
                Assert.True(WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address = '202.1.2.R1' AND event_id = 'RO009'")) == 1));
            }
            finally
            {
                // Runs even when an assert fails; closing the listener frees port 18099 for the
                // next run.
                driver.StopService = true;
                server.Stop();
            }
        }
    }
}
