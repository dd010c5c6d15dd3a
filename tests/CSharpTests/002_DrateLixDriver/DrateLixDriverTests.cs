using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using DalleMex;
using MySqlConnector;
using Xunit;
using Z9.Protobuf;
using Z9.Spcore.Proto;
using Z9Panel;

namespace CSharpTests.DrateLix002
{
    /// <summary>Program 002's runner (drivers row 220 of this host) with one panel stand-in (controllers row 220.1, matched by MAC) dialled in on 9723.</summary>
    public class DrateLixFixture : IDisposable
    {
        internal const string Db = "Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000";
        /// <summary>
        /// Panel stays null if none of the 30 connection attempts saw a GetTimeReq. The test
        /// constructor asserts that it is set.
        /// </summary>
        public Panel Panel;

        public DrateLixFixture() : this(null) { }

        /// <param name="prepare">runs before the runner starts: the rows and settings a derived fixture adds</param>
        protected DrateLixFixture(Action prepare)
        {
            Sql(@"DELETE FROM drivers WHERE driver_type = '22000' OR driver_id = 220;
                INSERT INTO drivers (driver_id, computer_name, driver_type, description) VALUES (220, @p, '22000', 'DrateLix 220');
                DELETE FROM controllers WHERE address = '220.1'; DELETE FROM events WHERE address LIKE '220.%'; DELETE FROM controller_commands WHERE address LIKE '220%';
                INSERT INTO controllers (address, driver_id, controller_address, controller_type, poll, dialect, sub_controller_type, mac_address, ec_1_ip_address)
                  VALUES ('220.1', 220, 1, '22000', 1, 1, 31001, '00:22:00:00:00:01', '127.0.0.1');
                REPLACE INTO personnel (id, first_name, last_name, user_flag, modified_date) VALUES (22001, 'Zed', 'Nine', 1, NOW());
                REPLACE INTO credentials (id, record_id, record_number, credential_number, facility_code) VALUES (22001, 22001, 1, 123456, 7)", Environment.MachineName);
            // A derived fixture's rows go in after the base rows and before the runner reads the
            // database.
            prepare?.Invoke();
            var runner = new ServiceRunner(EnabledService.ADR, 22000);
            // OnStart is protected on ServiceBase, so it is invoked by reflection with an empty
            // argument array.
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, new object[] { new string[0] });
            // The panel is taken once the driver has listed its controller; until then the listener turns it away.
            for (int i = 0; i < 30 && Panel == null; i++)
            {
                // Each attempt uses a new Panel. A refused connect sleeps 1 s, and a connection
                // that gets no GetTimeReq within 2 s is closed. The loop therefore waits at most
                // about 30 to 60 s plus connect time.
                var panel = new Panel("00:22:00:00:00:01");
                try { panel.Connect("127.0.0.1", 9723); } catch (Exception) { System.Threading.Thread.Sleep(1000); continue; }
                if (panel.WaitFor(p => p.Received.Any(e => e.BodyCase == Envelope.BodyOneofCase.GetTimeReq), 2000)) Panel = panel; else panel.Close();
            }
        }

        public virtual void Dispose()
        {
            Panel?.Close();
            // A 'fin' command is queued for address 220, and 3 s pass before the controller and
            // person rows are deleted.
            Sql("INSERT INTO controller_commands (address, cmd) VALUES ('220', 'fin')");
            System.Threading.Thread.Sleep(3000);
            Sql("DELETE FROM controllers WHERE address = '220.1'; DELETE FROM personnel WHERE id = 22001; DELETE FROM credentials WHERE id = 22001");
        }

        internal static void Sql(string sql, string p = null)
        {
            // Each call opens its own connection. It always binds @p, and the multi-statement text
            // runs as one command.
            using (var c = new MySqlConnection(Db)) { c.Open(); var cmd = new MySqlCommand(sql, c); cmd.Parameters.AddWithValue("@p", p); cmd.ExecuteNonQuery(); }
        }

        internal static object Scalar(string sql)
        {
            using (var c = new MySqlConnection(Db)) { c.Open(); return new MySqlCommand(sql, c).ExecuteScalar(); }
        }

        internal static bool WaitFor(Func<bool> f, int ms = 15000)
        {
            // Polls every 100 ms until the deadline. A final check after the loop lets a condition
            // that turned true at the last moment still pass.
            for (var end = DateTime.Now.AddMilliseconds(ms); DateTime.Now < end; System.Threading.Thread.Sleep(100)) if (f()) return true;
            return f();
        }
    }

    // The driver's id and manager are static: these run alone, after the parallel tests.
    [CollectionDefinition("DrateLix002", DisableParallelization = true)]
    public class DrateLixCollection : ICollectionFixture<DrateLixFixture> { }

    [Collection("DrateLix002")]
    public class DrateLixDriverTests
    {
        private readonly DrateLixFixture F;
        /// <summary>
        /// Asserting in the constructor makes each test fail at once when the fixture got no panel.
        /// </summary>
        public DrateLixDriverTests(DrateLixFixture f) { F = f; Assert.NotNull(F.Panel); }

        [Fact]
        public void PanelComesOnline_WithItsIdentification_AndClock()
        {
            // PO001 for 220.1 is the event this test takes as the panel coming online.
            Assert.True(DrateLixFixture.WaitFor(() => DrateLixFixture.Scalar("SELECT COUNT(*) FROM events WHERE address = '220.1' AND event_id = 'PO001'").ToString() != "0"));
            // The software's admin login is made from the MAC address the panel identified with.
            Assert.True(F.Panel.WaitFor(p => p.Records<Cred>("cred").Any(c => c.Unid == int.MaxValue && c.CardPin.Pin == "ic-000001")));
            Assert.True(F.Panel.WaitFor(p => p.Received.Any(e => e.BodyCase == Envelope.BodyOneofCase.StartEvts)));
        }

        [Fact]
        public void UserRecordCommand_IsDownloadedAsCredential()
        {
            // The result is "1" followed by 31 "0", 32 values in all, so only the first slot is
            // set.
            string acls = string.Join(" ", new[] { "1" }.Concat(Enumerable.Repeat("0", 31)));
            DrateLixFixture.Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('220.1', '304 22001 1 1 123456 0 \"1234\" {acls} 0 0 1700000000 1900000000 0 0 0 0 0')");
            // The record is expected under unid 22001, the credential id seeded by the fixture,
            // within 20 s.
            Assert.True(F.Panel.WaitFor(p => p.Records<Cred>("cred").Any(c => c.Unid == 22001), 20000));
            var cred = F.Panel.Records<Cred>("cred").First(c => c.Unid == 22001);
            // CredNum is a big-integer field. The expected 123456 is the credential_number seeded
            // for 22001.
            Assert.Equal(123456, (int)cred.CardPin.CredNum.ToBigInteger());
            Assert.Equal("1234", cred.CardPin.Pin);
        }

        [Fact]
        public void MomentaryUnlockCommand_ReachesThePanelAsDoorAction()
        {
            DrateLixFixture.Sql("INSERT INTO controller_commands (address, cmd) VALUES ('220.1', '311 1 1')");
            Assert.True(F.Panel.WaitFor(p => p.Received.Any(e => e.DevActionReq?.DevActionType == DevActionType.DoorMomentaryUnlock), 20000));
        }

        [Fact]
        public void PanelEvent_IsLoggedWithItsCardNumber()
        {
            // SendEvt numbers the event and stamps HwTime. If StartEvts has already arrived it
            // sends the event now; otherwise the event waits until StartEvts arrives.
            F.Panel.SendEvt(new Evt { EvtCodeNum = (int)EvtCode.EvcAccessGranted, EvtDevRef = new EvtDevRef { Unid = 1 }, EvtCredRef = new EvtCredRef { CredNum = SpCoreProtoUtil.ToBigIntegerData(654321) } });
            // The card number is expected in data2 of any events row under 220.1.
            Assert.True(DrateLixFixture.WaitFor(() => DrateLixFixture.Scalar("SELECT COUNT(*) FROM events WHERE address LIKE '220.1%' AND data2 = '654321'").ToString() != "0"));
        }

        [Fact]
        public void DoorUnlockedEvent_IsRecordedAsRI003()
        {
            F.Panel.SendEvt(new Evt { EvtCodeNum = (int)EvtCode.EvcDoorUnlocked, EvtDevRef = new EvtDevRef { Unid = 1 } });
            Assert.True(DrateLixFixture.WaitFor(() => DrateLixFixture.Scalar("SELECT COUNT(*) FROM events WHERE address LIKE '220.1%' AND event_id = 'RI003'").ToString() != "0"));
        }

        [Fact]
        public void FirmwareCommand_PushesTheFileInChunks_ThenUpgrades()
        {
            string dir = Path.Combine(Path.GetTempPath(), "z9fw002");
            Directory.CreateDirectory(dir);
            var bytes = new byte[150000];
            new Random(2).NextBytes(bytes);
            File.WriteAllBytes(Path.Combine(dir, "azureZ9_9.0.0.app"), bytes);
            DrateLixFixture.Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('220.1', '206 1 0 {dir}')");
            // The file is written as azureZ9_9.0.0.app, but the upgrade is expected to name
            // "upgrade.app".
            Assert.True(F.Panel.WaitFor(p => p.Received.Any(e => e.UpgradeReq?.Filename == "upgrade.app"), 30000));
            Assert.True(F.Panel.Received.Count(e => e.PushFileChunkReq != null) > 1);
            Assert.Equal(bytes, F.Panel.Files["upgrade.app"].ToArray());
        }
    }
}
