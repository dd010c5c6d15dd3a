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
                   VALUES ('283.1', 283, 1, 28000, 1, '127.0.0.1', 18083, 8);", Environment.MachineName);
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
            }
            finally
            {
                typeof(ServiceBase).GetMethod("OnStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, null);
                router.Stop();
            }
        }
    }
}
