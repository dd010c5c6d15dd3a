using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using DalleMex;
using Xunit;

namespace CSharpTests.AssaDsr003
{
    /// <summary>
    /// Program 003's runner (ServiceRunner for the AssaDSR flag, number 28000) on drivers row 284 of this host, controller 284.1
    /// (model 8) on the door service router stand-in at 127.0.0.1:18084 with two locks; the driver's callback listener is on 19084.
    /// The runner starts once for the class; each lock becomes a sub-controller (284.1.1, 284.1.2) with reader R1.
    /// </summary>
    public class AssaDsrLockTests : IClassFixture<AssaDsrLockTests.Driver>
    {
        const string Commands = "/var/lib/is2000/Data/Drivers/284/Commands";
        readonly Driver driver;

        public AssaDsrLockTests(Driver driver) { this.driver = driver; }

        public class Driver : IDisposable
        {
            public readonly DoorServiceRouter.Router Router = new DoorServiceRouter.Router(18084, "lock-284-a", "lock-284-b");
            readonly ServiceRunner runner = new ServiceRunner(EnabledService.AssaDSR, 28000);
            const string Rows = @"DELETE FROM controllers WHERE driver_id = 284; DELETE FROM sub_controllers WHERE address LIKE '284.%'; DELETE FROM devices WHERE address LIKE '284.%';
                DELETE FROM events WHERE address LIKE '284%'; DELETE FROM hardware_properties WHERE address LIKE '284.%'; DELETE FROM states WHERE address LIKE '284%';
                DELETE FROM controller_commands WHERE address LIKE '284%'; DELETE FROM secured_areas WHERE address = '284.1';";

            public Driver()
            {
                Sql(@"DELETE FROM drivers WHERE driver_id = 284 OR (driver_type = '28000' AND computer_name = @p);
                    INSERT INTO drivers (driver_id, computer_name, driver_type, description) VALUES (284, @p, '28000', 'AssaDSR driver 003');" + Rows + @"
                    INSERT INTO controllers (address, driver_id, controller_address, controller_type, poll, EC_1_Name, baud_rate, model)
                       VALUES ('284.1', 284, 1, 28000, 1, '127.0.0.1', 18084, 8);", Environment.MachineName);
                Router.Start();
                var manager = typeof(ServiceRunner).Assembly.GetType("DalleMex.AssaDSR.AssaDSRManager", true).GetProperty("Instance").GetValue(null);
                manager.GetType().GetProperty("CallbackPort", BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).SetValue(manager, 19084);
                manager.GetType().GetProperty("CallbackUrl").SetValue(manager, "127.0.0.1");
                typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
                // Past the licence check both locks are listed and get their sub-controller and reader rows.
                Assert.True(WaitFor(() => Convert.ToInt64(Sql("SELECT COUNT(*) FROM devices WHERE address LIKE '284.1.%.R1' AND alarm_mm LIKE 'lock-284-%'")) == 2
                    && Router.CallbackAddress != null));
                Directory.CreateDirectory(Commands);
            }

            public void Dispose()
            {
                typeof(ServiceBase).GetMethod("OnStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, null);
                Router.Stop();
                Sql("DELETE FROM drivers WHERE driver_id = 284;" + Rows);
                Directory.Delete("/var/lib/is2000/Data/Drivers/284", true);
            }
        }

        static object Sql(string sql, object p = null) => AssaDsrDriverTests.Sql(sql, p);

        static bool WaitFor(Func<bool> done) => AssaDsrDriverTests.WaitFor(done);

        static void Run(string name, string lines) => File.WriteAllText(Path.Combine(Commands, name + ".cm0"), lines + "\n");

        string LockOf(string sub) => (string)Sql("SELECT alarm_mm FROM devices WHERE address = @p", "284.1." + sub + ".R1");

        string Seen() => string.Join(";", driver.Router.Requests.Select(q => q.Operation));

        [Fact]
        public void ReaderModesUnlockAndLockTheLock()
        {
            string door1 = LockOf("1");
            DoorServiceRouter.Router router = driver.Router;
            // 308 rows name door 1 by reader address 2: mode 6 (unlock) leaves the lock unlocked, 7 (lock) locks it.
            Run("unlock", "308 1 2 6");
            Assert.True(WaitFor(() => router.LockState(door1) == "UNLOCKED"), Seen());
            Run("lock", "308 1 2 7");
            Assert.True(WaitFor(() => router.LockState(door1) == "LOCKED"), Seen());
            // Arm (4) and disarm (5) lock it too.
            Run("armdisarm", "308 1 2 6\n308 1 2 4\n308 1 2 6\n308 1 2 5");
            Assert.True(WaitFor(() => router.Requests.Count(q => q.Operation == "lock") == 3 && router.LockState(door1) == "LOCKED"), Seen());
            Assert.Equal(3, router.Requests.Count(q => q.Operation == "unlock"));
        }

        [Fact]
        public void DoorAndSecuredAreaSchedulesBecomeUnlockModes()
        {
            // 1120: door 284.1.1.D1 on schedule 4 unlocks its lock by schedule 4 (mode of group 4).
            Sql("UPDATE devices SET time_schedule = 4 WHERE address = '284.1.1.D1'");
            Run("doorsched", "1120 284.1");
            Func<string, System.Xml.Linq.XElement> mode = id => driver.Router.Entities("AccessPointMode").FirstOrDefault(m => (string)m.Element("id") == id);
            Assert.True(WaitFor(() => mode("00000000-0000-0007-0000-000000000004") != null), Seen());
            var byDoor = mode("00000000-0000-0007-0000-000000000004");
            Assert.Equal("00000000-0000-0006-0000-000000000004", (string)byDoor.Element("scheduleId"));
            Assert.Equal(new[] { LockOf("1") }, byDoor.Elements("accessPointIds").Select(e => e.Value));
            Assert.Equal("UNLOCK", (string)byDoor.Element("accessPointModeType"));

            // 120: the reader of lock 2 in secured area 3, whose unlock schedule is 6, gets the mode of group 3; group 4 has no door left,
            // and lock 1's area 2, entered without a schedule, none.
            Sql("INSERT INTO secured_areas (address, id, description, time_schedule) VALUES ('284.1', 3, 'Lobby', 6); UPDATE devices SET group_id = 3 WHERE address = '284.1.2.R1';" +
                "INSERT INTO secured_areas (address, id, description) VALUES ('284.1', 2, 'Dock'); UPDATE devices SET group_id = 2 WHERE address = '284.1.1.R1'");
            Run("areasched", "120 284.1");
            Assert.True(WaitFor(() => mode("00000000-0000-0007-0000-000000000003") != null && mode("00000000-0000-0007-0000-000000000004") == null), Seen());
            Assert.Null(mode("00000000-0000-0007-0000-000000000002"));
            var byArea = mode("00000000-0000-0007-0000-000000000003");
            Assert.Equal("00000000-0000-0006-0000-000000000006", (string)byArea.Element("scheduleId"));
            Assert.Equal(new[] { LockOf("2") }, byArea.Elements("accessPointIds").Select(e => e.Value));
        }

        [Fact]
        public void FirstPersonThroughModeIsSavedOnTheRouter()
        {
            // Mode 8 (disable anti-passback) on door 2 gives its lock the always-on first-person-through mode.
            Run("firstperson", "308 1 4 8");
            Func<System.Xml.Linq.XElement> mode = () => driver.Router.Entities("AccessPointMode").FirstOrDefault(m => (string)m.Element("id") == "00000000-0000-0007-0001-00000000000c");
            Assert.True(WaitFor(() => mode() != null), Seen());
            Assert.Equal("FIRST_PERSON_THROUGH", (string)mode().Element("accessPointModeType"));
            Assert.Equal(new[] { LockOf("2") }, mode().Elements("accessPointIds").Select(e => e.Value));
        }

        [Fact]
        public void EventOfTheSecondLockIsRecordedAtItsReader()
        {
            driver.Router.PostCallback("newEvent", DoorServiceRouter.Router.LogEntry(LockOf("2"), "ACCESS_GRANTED", DateTime.Now));
            Assert.True(WaitFor(() => Sql("SELECT address FROM events WHERE address LIKE '284.1.%' AND event_id = 'RO001'") != null));
            Assert.Equal("284.1.2.R1", Sql("SELECT address FROM events WHERE address LIKE '284.1.%' AND event_id = 'RO001'"));
        }
    }
}
