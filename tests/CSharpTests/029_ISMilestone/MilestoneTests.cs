using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using IS2000Common;
using ISMilestone;
using MySqlConnector;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Host;
using VideoOS.Platform.AccessControl.Plugin;
using VideoOS.Platform.SDK;
using Xunit;

namespace CSharpTests.Part029
{
    /// <summary>
    /// 029's ACM server started from the setup's settings on a free port, with an Axis controller 29.1 (driver 29), a door
    /// with reader and a holder with photo and card in the database, and 030's plug-in loaded in the host stand-in against it.
    /// </summary>
    public sealed class MilestoneFixture : IDisposable
    {
        const string Db = "Server=127.0.0.1;Database=IS2000;User ID=is2000;Password=is2000";
        /// <summary>
        /// Driver 29's command files appear in this folder; the fixture empties it, and the command
        /// tests read or count the *.cm0 files in it.
        /// </summary>
        public readonly string CommandDir = "/var/lib/is2000/Data/Drivers/29/Commands";
        public readonly ACPluginHost Host;
        public readonly ACConfiguration Configuration;

        public MilestoneFixture()
        {
            // A 4x4 PNG is encoded in memory and becomes the photo blob, bound as @p in the
            // seeding batch below.
            byte[] photo;
            using (var bmp = new Bitmap(4, 4))
            using (var ms = new MemoryStream()) { bmp.Save(ms, ImageFormat.Png); photo = ms.ToArray(); }
            // Events left under 29.1 by an earlier run are removed before seeding.
            Sql("DELETE FROM events WHERE address LIKE '29.1.%'");
            // REPLACE lets the seeding run again over rows that an interrupted run left behind;
            // the photo file name ties the personnel row to its personnel_photos blob.
            Sql(@"REPLACE INTO drivers (driver_id, driver_type) VALUES (29, '26000');
                REPLACE INTO controllers (address, driver_id, controller_type, description, dialect, cstatus) VALUES ('29.1', 29, 26000, 'Milestone Axis', 0, 1);
                REPLACE INTO sub_controllers (address, controller_address, description, sub_controller_type) VALUES ('29.1.1', '29.1', 'Axis Sub', 26100);
                REPLACE INTO devices (address, sub_controller_address, description, device_type) VALUES ('29.1.1.D1', '29.1.1', 'Lobby Door', 'Door'), ('29.1.1.R1', '29.1.1', 'Lobby Reader', 'Reader');
                REPLACE INTO personnel (id, first_name, last_name, photo) VALUES (2901, 'Jane', 'Milestone', 'ms2901.png');
                REPLACE INTO credentials (record_id, record_number, credential_number) VALUES (2901, 1, '292901');
                REPLACE INTO personnel_photos (file, blobdata) VALUES ('ms2901.png', @p)", photo);
            Directory.CreateDirectory(CommandDir);
            // Stale files are deleted because the door-command test reads the first *.cm0 it finds
            // and the split-frame test counts them.
            foreach (string f in Directory.GetFiles(CommandDir)) File.Delete(f);

            var manager = MilestoneVideoManager.Instance;
            int port = FreePort();
            manager.ACMServerPort = port;
            // IFNULL gives 0 when events is empty, and Scalar returns object, so the value is
            // converted to long.
            manager.LastEventID = Convert.ToInt64(Scalar("SELECT IFNULL(MAX(id), 0) FROM events"));
            manager.StartACMListener();
            Host = ACPluginHost.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyteDex.dll"),
                new Dictionary<string, string> { { "address", "127.0.0.1" }, { "port", port.ToString() } });
            // Blocks for up to 40 seconds until holder 2901 is in the plug-in's cache; the result
            // is not checked, and FetchConfiguration then has its own 20-second limit.
            ACPluginHost.WaitFor(() => Host.System.CredentialHolderManager.GetCredentialHolder("2901") != null, 40000);
            Configuration = Host.FetchConfiguration(20000);
        }

        /// <summary>
        /// Binding port 0 lets the system choose an unused loopback port; the number is read back
        /// and the listener is released so the caller can bind that port.
        /// </summary>
        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public static void Sql(string sql, object p = null)
        {
            using (var c = new MySqlConnection(Db))
            {
                c.Open();
                var cmd = new MySqlCommand(sql, c);
                cmd.Parameters.AddWithValue("@p", p);
                cmd.ExecuteNonQuery();
            }
        }

        public static object Scalar(string sql)
        {
            using (var c = new MySqlConnection(Db)) { c.Open(); return new MySqlCommand(sql, c).ExecuteScalar(); }
        }

        /// <summary>
        /// The host is disposed first, then the listener is stopped, and the deletes cover each
        /// table the constructor seeded.
        /// </summary>
        public void Dispose()
        {
            Host.Dispose();
            MilestoneVideoManager.Instance.StopACMListener();
            Sql("DELETE FROM events WHERE address LIKE '29.1.%'; DELETE FROM devices WHERE address LIKE '29.1.%'; DELETE FROM sub_controllers WHERE address = '29.1.1';" +
                "DELETE FROM controllers WHERE address = '29.1'; DELETE FROM drivers WHERE driver_id = 29; DELETE FROM personnel WHERE id = 2901;" +
                "DELETE FROM credentials WHERE record_id = 2901; DELETE FROM personnel_photos WHERE file = 'ms2901.png'");
        }
    }

    /// <summary>
    /// xUnit builds one MilestoneFixture for the whole class, so the tests share its listener, host
    /// and rows, and command-file counts must be taken relative to what earlier tests left.
    /// </summary>
    public class MilestoneAcmServerTests : IClassFixture<MilestoneFixture>
    {
        readonly MilestoneFixture _f;
        public MilestoneAcmServerTests(MilestoneFixture f) { _f = f; }

        [Fact]
        public void PluginFetchesConfigurationFromTheDatabase()
        {
            Assert.NotNull(_f.Configuration);
            // Each unit becomes "id:type:parent"; the controller has no parent, so its entry ends
            // in a colon, and the reader's parent is the door rather than the sub-controller.
            var units = _f.Configuration.ACElements.OfType<ACUnit>().Select(u => u.Id + ":" + u.InstanceTypeId + ":" + u.ParentUnitId).ToList();
            Assert.Contains("29.1:Controller:", units);
            Assert.Contains("29.1.1:SubController:29.1", units);
            Assert.Contains("29.1.1.D1:Door:29.1.1", units);
            Assert.Contains("29.1.1.R1:Reader:29.1.1.D1", units);
        }

        [Fact]
        public void DoorCommandFromPlugin_BecomesAxisCommandFile()
        {
            Assert.True(_f.Host.System.CommandManager.ExecuteCommand("29.1.1.D1", "MomentaryUnlock").Success);
            Assert.True(ACPluginHost.WaitFor(() => Directory.GetFiles(_f.CommandDir, "*.cm0").Any(), 10000));
            // The file can exist before its text is written, so this waits up to two more seconds
            // for content; the result is not asserted, and the Equal below does the check.
            ACPluginHost.WaitFor(() => File.ReadAllText(Directory.GetFiles(_f.CommandDir, "*.cm0")[0]).Length > 0, 2000);
            Assert.Equal("311 1 0", File.ReadAllText(Directory.GetFiles(_f.CommandDir, "*.cm0")[0]).Trim());
        }

        [Fact]
        public void CommandSplitAcrossTwoReads_RunsOnce()
        {
            // Earlier tests may already have written command files, so the count is taken first.
            int before = Directory.GetFiles(_f.CommandDir, "*.cm0").Length;
            using (var c = new TcpClient("127.0.0.1", MilestoneVideoManager.Instance.ACMServerPort))
            {
                // The frame is cut inside the word DOOR, and only the tail carries the '\0' that
                // ends a frame, so the listener must join both reads before it acts.
                byte[] head = Encoding.UTF8.GetBytes("RC012|x|29.1.1.R1|DO"), tail = Encoding.UTF8.GetBytes("OR|admin|1\0");
                c.GetStream().Write(head, 0, head.Length);
                // The pause lets the head be read on its own before the tail is written.
                Thread.Sleep(500);
                c.GetStream().Write(tail, 0, tail.Length);
                Assert.True(ACPluginHost.WaitFor(() => Directory.GetFiles(_f.CommandDir, "*.cm0").Length > before, 10000));
                // The extra second gives a duplicate run time to appear before the check for
                // exactly one new file.
                Thread.Sleep(1000);
                Assert.Equal(before + 1, Directory.GetFiles(_f.CommandDir, "*.cm0").Length);
            }
        }

        [Fact]
        public void DatabaseEvent_BecomesACEventWithItsHolder()
        {
            // The event names the reader and carries card 292901 in data; the plug-in is expected
            // to report it on the reader's door, with that card's holder.
            MilestoneFixture.Sql("INSERT INTO events (date, time_string, address, event_id, data, data2) VALUES (CURDATE(), '10:11:12', '29.1.1.R1', 'RO001', '292901', '')");
            Assert.True(ACPluginHost.WaitFor(() => _f.Host.Events.ToArray().Any(e => e.EventTypeId == "RO001" && e.SourceId == "29.1.1.D1"), 10000));
            Assert.Equal(new[] { "2901" }, _f.Host.Events.ToArray().First(e => e.SourceId == "29.1.1.D1").CredentialHolderIds);
        }

        [Fact]
        public void HolderSearch_FindsPersonnelWithPhoto()
        {
            // The search words come in the reverse order of the holder's name and are still
            // expected to match.
            var found = _f.Host.System.CredentialHolderManager.SearchCredentialHolders("milestone jane", 10);
            Assert.Equal("2901:Jane Milestone", string.Join(",", found.Results.Select(r => r.Id + ":" + r.Name)));
            Assert.NotNull(_f.Host.System.CredentialHolderManager.GetCredentialHolder("2901").Image);
        }

        [Fact]
        public void CameraList_EmptyWhenLoginRefused_ListedAfterLogin()
        {
            int port = MilestoneFixture.FreePort();
            var lists = new List<string>();
            // Only results for controllers 2902 and 2903 are kept, each as "id:" followed by its
            // result values joined with ';'; the lock guards the list while the test thread reads
            // it.
            ISEventHandler h = (s, e) => { if (e.message.ControllerID == 2902 || e.message.ControllerID == 2903) lock (lists) lists.Add(e.message.ControllerID + ":" + string.Join(";", e.message.results.Values)); };
            var manager = MilestoneVideoManager.Instance;
            manager.EventAvailable += h;
            using (new VmsStandIn(port, "admin", "secret", new[] { "Lobby Cam", "Gate Cam" }))
            {
                // Adding a controller with the wrong password still returns true; the refusal
                // shows only as an empty list, "2903:" with nothing after the colon.
                Assert.True(manager.AddVideoController(2903, "127.0.0.1", (uint)port, "admin", "wrong"));
                manager.GetCameraList(2903);
                Assert.True(ACPluginHost.WaitFor(() => lists.Count == 1, 5000));
                Assert.Equal("2903:", lists[0]);
                manager.RemoveController(2903);

                Assert.True(manager.AddVideoController(2902, "127.0.0.1", (uint)port, "admin", "secret"));
                manager.GetCameraList(2902);
                Assert.True(ACPluginHost.WaitFor(() => lists.Count == 2, 5000));
                // Substring(5) strips the five-character "2902:" prefix and leaves the
                // ';'-separated event lines.
                string[] events = lists[1].Substring(5).Split(';');
                // Field 4 of each line is the camera name; sorting makes the check independent of
                // the order the cameras arrive in.
                Assert.Equal(new[] { "Gate Cam", "Lobby Cam" }, events.Select(e => e.Split('|')[4]).OrderBy(n => n));
                Assert.StartsWith("SE099|", events[0]);
                // Field 2 of the event line carries the controller id.
                Assert.Equal("2902", events[0].Split('|')[2]);
            }
            manager.EventAvailable -= h;
            manager.RemoveController(2902);
        }
    }
}
