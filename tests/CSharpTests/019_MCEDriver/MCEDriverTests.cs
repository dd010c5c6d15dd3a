/*
 * Runs the MCE driver in-process against an MCEControllerStandIn on port 46011 and the IS2000
 * MySQL database, and checks traffic in both directions. MCEDriverFixture seeds driver, controller
 * and mask rows and starts the service through its protected OnStart. It is shared by every test
 * in MCEDriverTests through IClassFixture, so all tests talk to one running driver and one
 * controller whose Received list keeps growing. Tests feed input as controller_commands rows,
 * command files or simulated card reads and frames. They then poll either Received by topic or the
 * database until the expected result appears.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using MySqlConnector;
using Xunit;
using Standin = MCEControllerStandIn.MCEControllerStandIn;

namespace CSharpTests.MCE019
{
    /// <summary>
    /// The MCE driver started as mono-service starts it (the ServiceBase its Main hands on, OnStart), with driver 1900's
    /// controller 1 pointing at the controller stand-in on port 46011 and a reader panel 1901.2 for forwarded card reads.
    /// </summary>
    public sealed class MCEDriverFixture : IDisposable
    {
        public const string Cs = "Server=127.0.0.1;Database=IS2000;UID=is2000;PWD=is2000";
        public readonly Standin Controller = new Standin(46011);
        public readonly global::MCEDriver.MCEDriver Driver;
        public readonly string CommandFolder;

        public static void Sql(string sql)
        {
            using (var c = new MySqlConnection(Cs)) { c.Open(); new MySqlCommand(sql, c).ExecuteNonQuery(); }
        }

        public static object Scalar(string sql)
        {
            using (var c = new MySqlConnection(Cs)) { c.Open(); return new MySqlCommand(sql, c).ExecuteScalar(); }
        }

        public MCEDriverFixture()
        {
            // Leftovers for driver 1900 and both controller addresses are deleted before the
            // inserts, so a rerun starts from the same rows. The LIKE '190_.%' pattern covers
            // command rows under both 1900.x and 1901.x. All of this runs before OnStart.
            Sql("DELETE FROM drivers WHERE driver_id=1900 OR driver_type='31000'; DELETE FROM channels WHERE driver_id=1900;" +
                "DELETE FROM controllers WHERE address IN ('1900.1','1901.2'); DELETE FROM veldadex_mask WHERE controller_address='1900.1';" +
                "DELETE FROM veldadex_smask WHERE Address LIKE '1901.%'; DELETE FROM controller_commands WHERE address LIKE '190_.%';" +
                $"INSERT INTO drivers (driver_id, computer_name, driver_type, description) VALUES (1900, '{Dns.GetHostName()}', '31000', 'MCE Driver');" +
                "INSERT INTO channels (driver_id, Channel) VALUES (1900, 1);" +
                "INSERT INTO controllers (address, driver_id, controller_address, physical_address, poll, EC_1_Name, port2, Max_Cards, description)" +
                " VALUES ('1900.1', 1900, 1, 1, 1, '127.0.0.1', 46011, 16, 'MCE bank 1');" +
                "INSERT INTO controllers (address, driver_id, controller_address, description, card_format1) VALUES ('1901.2', 1901, 2, 'Reader panel', 'x 55 x x x 26 x x x x 8 1 16 9 0 0');" +
                "INSERT INTO veldadex_mask (controller_address, type, state, sf, sr) VALUES ('1900.1', 1, 0, '05', '00');" +
                "INSERT INTO veldadex_smask (type, state, sf, dop_floor_id, Address) VALUES (2, 0, '3', 4, '1901.2.3.R2');");
            Driver = new global::MCEDriver.MCEDriver();
            ServiceBase service = Driver;
            // ServiceBase.OnStart is protected, so it is reached by reflection and given an empty
            // argument array.
            typeof(ServiceBase).GetMethod("OnStart", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, new object[] { new string[0] });
            // Waits up to 25 seconds for a directory under the driver's data folder whose name
            // ends in Commands, then rebuilds the path as its parent plus Commands. If none
            // appears, Until returns null, Path.Combine throws, and the fixture fails to
            // construct.
            CommandFolder = Path.Combine(Path.GetDirectoryName(MCEDriverTests.Until(() => Directory.GetDirectories("/var/lib/is2000/Data/Drivers/1900").FirstOrDefault(d => d.EndsWith("Commands")))), "Commands");
        }

        public void Dispose()
        {
            ServiceBase service = Driver;
            typeof(ServiceBase).GetMethod("OnStop", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, null);
            Controller.Stop();
            Sql("DELETE FROM controller_commands WHERE address LIKE '190_.%'");
        }
    }

    public class MCEDriverTests : IClassFixture<MCEDriverFixture>
    {
        readonly MCEDriverFixture f;
        public MCEDriverTests(MCEDriverFixture fixture) { f = fixture; }

        /// <summary>
        /// Calls get every 200 ms until it returns non-null or the time runs out, then returns
        /// null; the callers' Assert.NotNull turns that into a failure.
        /// </summary>
        public static T Until<T>(Func<T> get, int seconds = 25) where T : class
        {
            for (var end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(200))
            {
                var v = get();
                if (v != null) return v;
            }
            return null;
        }

        byte[] Frame(uint topic, Func<byte[], bool> match)
        {
            // Received holds (topic, payload) pairs, scanned under a lock on the list. The first
            // payload on the topic that passes match is returned. Received is not cleared between
            // tests, so a frame seen earlier also matches.
            return Until(() => { lock (f.Controller.Received) return f.Controller.Received.Where(r => r.Key == topic).Select(r => r.Value).FirstOrDefault(match); });
        }

        static string Mask(params int[] ones)
        {
            // 400 characters, all '0', with a '1' at each given index; an index of 400 or more
            // throws.
            var m = new string('0', 400).ToCharArray();
            foreach (var i in ones) m[i] = '1';
            return new string(m);
        }

        [Fact]
        public void OnlineControllerGetsSourceMapFromVeldadexMask()
        {
            // Login, vendor authentication, then PO001 loads veldadex_mask state 0 (source), SF "05": floors 1 and 3 front.
            var map = Frame(2029, p => true);
            Assert.NotNull(map);
            // Beyond the first six bytes every byte must be zero, so no floor outside SF '05' is
            // set.
            Assert.Equal(new byte[] { 1, 0, 0, 0, 0, 0x05 }, map.Take(6).ToArray());
            Assert.True(map.Skip(6).All(b => b == 0));
        }

        [Fact]
        public void DatabaseCommandsReachControllerAsDecisionFrames()
        {
            // 2: granted at floor 4, front reader 3, mask front floors 2 and 5, rear floor 2; 6: denied in car 0 (sent as group 1, 0x08).
            MCEDriverFixture.Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('1900.1', '2 1 0 4242 4 0 3 0 0 0 {Mask(1, 4, 201)}'), ('1900.1', '6 1 0 4243 0 0 0 0 0 0 {Mask(0)}')");
            // The first four payload bytes, read by BitConverter, are matched against each command
            // row's fourth field, 4242 or 4243.
            var granted = Frame(2024, p => BitConverter.ToUInt32(p, 0) == 4242);
            Assert.NotNull(granted);
            // Mask(1, 4, 201) sets positions 1 and 4, expected as bits 1 and 4 of byte 9 (0x12),
            // and position 201, expected as bit 1 of byte 25 (0x02).
            Assert.Equal(new byte[] { 0, 4, 0, 3, 1, 0x12 }, granted.Skip(4).Take(6).ToArray());
            Assert.Equal(0x02, granted[25]);
            var denied = Frame(2024, p => BitConverter.ToUInt32(p, 0) == 4243);
            Assert.NotNull(denied);
            Assert.Equal(new byte[] { 0x08, 0, 1, 0, 0, 0x01 }, denied.Skip(4).Take(6).ToArray());
        }

        [Fact]
        public void CommandFileTurnstileGrantReachesController()
        {
            File.WriteAllText(Path.Combine(f.CommandFolder, "t19.cm0"), "1 1 0 77 2 0 1 9 0\n");
            var frame = Frame(2028, p => BitConverter.ToUInt32(p, 0) == 77);
            Assert.NotNull(frame);
            // group 0, floor 2, front, reader 1, granted, destination 9 at its front (1), no flags
            Assert.Equal(new byte[] { 0, 2, 0, 1, 1, 9, 1, 0 }, frame.Skip(4).ToArray());
        }

        [Fact]
        public void CardReadBecomes331RowForReaderPanel()
        {
            Assert.NotNull(Frame(2029, p => true)); // online
            // 26-bit card, facility 55, card 1234, at MCE reader 3 on floor 4 -> reader 1901.2.3.R2 (unit 2, control point 2*3+1)
            f.Controller.Card(0, 4, 0, 3, "0" + "00110111" + "0000010011010010" + "0");
            // The 26 card bits are a 0, the 8 bits 00110111 = 55, the 16 bits 0000010011010010 =
            // 1234, and a 0. ExecuteScalar returns null while no row exists, so Until keeps
            // polling.
            var cmd = Until(() => MCEDriverFixture.Scalar("SELECT cmd FROM controller_commands WHERE address='1901.2'") as string);
            Assert.Equal("331 2 1 7 -1 0 55 1234 0", cmd);
        }

        [Fact]
        public void NewSwipeAfterDeniedSwipeKeepsItsOwnTransaction()
        {
            Assert.NotNull(Frame(2029, p => true)); // online
            // Reader 5 on floor 6: a swipe denied (5) gets no travel data, then the next swipe there is granted (2).
            f.Controller.Card(0, 6, 0, 5, "0" + "00110111" + "0000010011010010" + "0");
            // Gives the driver a second to handle the swipe before the decision row is written.
            Thread.Sleep(1000);
            MCEDriverFixture.Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('1900.1', '5 1 0 4250 6 0 5 0 0 0 {Mask(0)}')");
            // In decision payloads byte 5 is the floor, byte 7 the reader, and byte 8 is 1 when
            // granted or 0 when denied, the same layout asserted in the other tests.
            var denied = Frame(2024, p => p[5] == 6 && p[7] == 5 && p[8] == 0);
            Assert.NotNull(denied);
            // The card field now ends in 0011, card 1235, so this is a fresh swipe and not the
            // same card again.
            f.Controller.Card(0, 6, 0, 5, "0" + "00110111" + "0000010011010011" + "0");
            Thread.Sleep(1000);
            MCEDriverFixture.Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('1900.1', '2 1 0 4251 6 0 5 0 0 0 {Mask(0)}')");
            var granted = Frame(2024, p => p[5] == 6 && p[7] == 5 && p[8] == 1);
            Assert.NotNull(granted);
            // The granted frame must carry the transaction number right after the denied one, so
            // the second swipe did not reuse the first one's transaction.
            Assert.Equal(BitConverter.ToUInt32(denied, 0) + 1, BitConverter.ToUInt32(granted, 0));
        }

        [Fact]
        public void TravelDataIsRecordedAsEvent()
        {
            Assert.NotNull(Frame(2029, p => true)); // online
            // The EC011 description is upserted and earlier EC011 events for this controller are
            // deleted, so the poll below only finds a row written after this point.
            MCEDriverFixture.Sql("REPLACE INTO event_descriptions (event_id, log_type, description) VALUES ('EC011', 102, 'Call dispatched to floor');" +
                "DELETE FROM events WHERE event_id='EC011' AND address LIKE '1900.1.%'");
            // Travel data (status topic 57): transaction 9, in-car code 1, from floor 2 front to floor 5 rear.
            f.Controller.Send(57, new byte[] { 9, 0, 0, 0, 0, 1, 2, 0, 5, 1 });
            Assert.NotNull(Until(() => MCEDriverFixture.Scalar("SELECT address FROM events WHERE event_id='EC011' AND address LIKE '1900.1.%'") as string));
        }
    }
}
