using System;
using System.IO;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using DalleMex;
using MySqlConnector;
using Xunit;

namespace CSharpTests.AssaDsr003
{
    /// <summary>
    /// Program 003's runner (ServiceRunner for the AssaDSR flag, number 28000) on drivers row 283 of this host, controller 283.1
    /// (model 8) pointing at the door service router stand-in on 127.0.0.1:18083; the driver's callback listener is on 19083.
    /// </summary>
    public class AssaDsrDriverTests
    {
        const string Commands = "/var/lib/is2000/Data/Drivers/283/Commands";
        const string Lock = "lock-283-a";

        internal static object Sql(string sql, object p = null)
        {
            using (var c = new MySqlConnection("Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000"))
            using (var cmd = new MySqlCommand(sql, c))
            {
                c.Open();
                cmd.Parameters.AddWithValue("@p", p);
                return cmd.ExecuteScalar();
            }
        }

        internal static bool WaitFor(Func<bool> done, int seconds = 40)
        {
            for (int i = 0; i < seconds * 5; i++) { if (done()) return true; Thread.Sleep(200); }
            return done();
        }

        static long Events(string code) => Convert.ToInt64(Sql("SELECT COUNT(*) FROM events WHERE address LIKE '283.1%' AND event_id = @p", code));

        static string Seen(DoorServiceRouter.Router r) => string.Join(";", System.Linq.Enumerable.Select(r.Requests, q => q.Operation));

        [Fact]
        public void RunnerLoadsTheRoutersDoors_UnlocksThroughTheRouter_AndRecordsPushedEvents()
        {
            Sql(@"DELETE FROM drivers WHERE driver_id = 283 OR (driver_type = '28000' AND computer_name = @p);
                INSERT INTO drivers (driver_id, computer_name, driver_type, description) VALUES (283, @p, '28000', 'AssaDSR driver 003');
                DELETE FROM controllers WHERE driver_id = 283; DELETE FROM sub_controllers WHERE address LIKE '283.%'; DELETE FROM devices WHERE address LIKE '283.%';
                DELETE FROM events WHERE address LIKE '283%'; DELETE FROM hardware_properties WHERE address LIKE '283.%'; DELETE FROM states WHERE address LIKE '283%'; DELETE FROM controller_commands WHERE address LIKE '283%';
                INSERT INTO controllers (address, driver_id, controller_address, controller_type, poll, EC_1_Name, baud_rate, model)
                   VALUES ('283.1', 283, 1, 28000, 1, '127.0.0.1', 18083, 8);
                REPLACE INTO personnel (id, first_name, last_name, name, user_flag, modified_date) VALUES (2831, 'Dora', 'Dsr', 'Dsr, Dora', 1, NOW());
                DELETE FROM credentials WHERE id = 2831; INSERT INTO credentials (id, record_id, record_number, credential_number, facility_code, mobile) VALUES (2831, 2831, 1, '28313', '0', 0);", Environment.MachineName);
            var router = new DoorServiceRouter.Router(18083, Lock);
            router.Start();
            // The manager's callback listener: port 19083 on 127.0.0.1 (the router stand-in posts from there).
            var manager = typeof(ServiceRunner).Assembly.GetType("DalleMex.AssaDSR.AssaDSRManager", true).GetProperty("Instance").GetValue(null);
            manager.GetType().GetProperty("CallbackPort", BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).SetValue(manager, 19083);
            manager.GetType().GetProperty("CallbackUrl").SetValue(manager, "127.0.0.1");
            var runner = new ServiceRunner(EnabledService.AssaDSR, 28000);
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
            try
            {
                // Past the licence check the controller comes online, registers its callback and lists the router's doors.
                Assert.True(WaitFor(() => Events("PO001") > 0));
                Assert.True(WaitFor(() => router.CallbackAddress != null && router.WaitFor("listAllAccessPoints", 0) != null), Seen(router));
                Assert.True(WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM devices WHERE address LIKE '283.1.%' AND alarm_mm = @p", Lock)) > 0));
                // Once the new lock is mapped to its sub-controller, its status from the router lands on 283.1.1.
                Assert.True(WaitFor(() => Sql("SELECT state FROM states WHERE address = '283.1.1.P1' AND last_updated > '2000-01-01'") != null));

                // A momentary unlock (door mode command 308 ... 100) reaches the router as pulseOpen.
                Sql("INSERT INTO controller_commands (address, cmd) VALUES ('283.1', '308 1 2 100')");
                Assert.True(router.WaitFor("pulseOpen", 40000) != null, Seen(router));

                // A log entry the router pushes becomes an IS2000 event.
                router.PostCallback("newEvent", DoorServiceRouter.Router.LogEntry(Lock, "ACCESS_GRANTED", DateTime.Now));
                Assert.True(WaitFor(() => Events("RO001") > 0));

                // Access level 7 (door 1 on schedule 3; this driver's 116 row: level in column 3, door i's schedule in column 5 + i)
                // and a user holding it (this driver's 304 row: levels in columns 7-38, card type 119, facility code 120, personnel id 123)
                // from a command file reach the router as an authorization and a user in it.
                var acl = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Repeat("0", 517));
                acl[0] = "116"; acl[2] = "1"; acl[3] = "7"; acl[6] = "3";
                var user = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Repeat("0", 130));
                user[0] = "304"; user[1] = "2831"; user[2] = "1"; user[3] = "1"; user[4] = "28313"; user[6] = "1234"; user[7] = "7"; user[123] = "2831";
                Directory.CreateDirectory(Commands);
                File.WriteAllText(Path.Combine(Commands, "dl003.cm0"), string.Join(" ", acl) + "\n" + string.Join(" ", user) + "\n");
                Assert.True(WaitFor(() => router.Entities("User").Count > 0
                    && System.Linq.Enumerable.Any(router.Entities("Authorization"), a => System.Linq.Enumerable.Any(a.Elements("userId")))), Seen(router));
                var held = System.Linq.Enumerable.First(router.Entities("Authorization"), a => System.Linq.Enumerable.Any(a.Elements("userId")));
                Assert.Equal(Lock, (string)held.Element("accessPointId"));

                // Schedule 5 (this driver's 1103 row: interval 1 in columns 4-14, Monday-Saturday 08:00-17:00) reaches the router
                // as a schedule with a day period; a full access level download ("fullacl": level 8 holds reader 283.1.1.R1
                // on schedule 5) becomes an authorization of that lock.
                Sql(@"REPLACE INTO regions (address, region_id) VALUES ('283.1', 283); DELETE FROM acl WHERE region_id = 283;
                    INSERT INTO acl (acl_id, region_id, device_address, time_schedule) VALUES (8, 283, '283.1.1.R1', 5); REPLACE INTO acl_descriptions VALUES (283, 8, 'DSR staff')");
                var ts = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Repeat("0", 136));
                ts[0] = "1103"; ts[2] = "1"; ts[3] = "5"; ts[4] = "1"; ts[5] = "800"; ts[6] = "1700";
                for (int i = 8; i <= 13; i++) ts[i] = "1";
                File.WriteAllText(Path.Combine(Commands, "ts003.cm0"), string.Join(" ", ts) + "\nfullacl 1\n");
                Assert.True(WaitFor(() => System.Linq.Enumerable.Any(router.Entities("Authorization"), a => (string)a.Element("id") == "00000000-0000-0002-0008-000000000005"
                    && (string)a.Element("accessPointId") == Lock)), Seen(router));
                Assert.Contains(router.Entities("Schedule"), e => (string)e.Element("id") == "00000000-0000-0006-0000-000000000005");
                Assert.NotEmpty(router.Entities("DayPeriod"));

                // Reader mode changes of door 1 (308 rows name it by reader address 2): unlock schedule (3) unlocks the lock, arm schedule (1) locks it.
                File.WriteAllText(Path.Combine(Commands, "mode003.cm0"), "308 1 2 3\n308 1 2 1\n");
                Assert.True(router.WaitFor("lock", 40000) != null, Seen(router));
                Assert.Equal(Lock, (string)router.WaitFor("unlock", 0).Body.Element("accessPointId"));
            }
            finally
            {
                typeof(ServiceBase).GetMethod("OnStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, null);
                router.Stop();
                Sql(@"DELETE FROM drivers WHERE driver_id = 283; DELETE FROM controllers WHERE driver_id = 283; DELETE FROM sub_controllers WHERE address LIKE '283.%';
                    DELETE FROM devices WHERE address LIKE '283.%'; DELETE FROM events WHERE address LIKE '283%'; DELETE FROM hardware_properties WHERE address LIKE '283.%';
                    DELETE FROM states WHERE address LIKE '283%'; DELETE FROM controller_commands WHERE address LIKE '283%'; DELETE FROM regions WHERE address = '283.1';
                    DELETE FROM acl WHERE region_id = 283; DELETE FROM acl_descriptions WHERE region_id = 283; DELETE FROM personnel WHERE id = 2831; DELETE FROM credentials WHERE id = 2831;");
                Directory.Delete("/var/lib/is2000/Data/Drivers/283", true);
            }
        }
    }
}
