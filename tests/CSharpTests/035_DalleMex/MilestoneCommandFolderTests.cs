/*
 * Runs the runner end to end. The test seeds database rows for a door's driver that belongs to
 * another host, starts the runner on a free port and connects the access-control plug-in host to
 * it. It then checks that door commands show up as lines in that driver's .cm0 command files. A
 * second test gives the runner's socket class a bare local listener with SSLEnabled set and checks
 * that enqueued data puts no readable byte on the wire. Cleanup stops the runner with Fin, then
 * removes the rows and both driver folders.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DalleMex;
using VideoOS.Platform.AccessControl.Elements;
using VideoOS.Platform.AccessControl.Host;
using Xunit;

namespace CSharpTests.DalleMex035
{
    /// <summary>
    /// Door commands of the access-control plug-in, through the Milestone runner (program 005, driver 2935), land as command
    /// files in the Commands folder of the door's driver (Axis driver 2926), the folder the drivers make and read.
    /// </summary>
    public class MilestoneCommandFolderTests
    {
        [Fact]
        public void DoorCommandsOfThePlugin_LandInTheDoorDriversCommandsFolder()
        {
            // This is the door driver's folder under the local data path. It is created here so
            // the Commands folder exists, and Lines reads it back after each command.
            string commands = Path.Combine(UCommon.UConstants.LocalPath, "Data", "Drivers", "2926", "Commands");
            Directory.CreateDirectory(commands);
            // REPLACE keeps the seeding working when rows with these keys already exist. Driver
            // 2926 gets a computer name other than this host, and personnel row 292926 is the
            // holder the plug-in host waits for below.
            DalleMexRunnerTests.Sql(@"REPLACE INTO drivers (driver_id, computer_name, driver_type) VALUES (2926, 'H29-ELSEWHERE', '26000');
                REPLACE INTO controllers (address, driver_id, controller_type, description, dialect, cstatus) VALUES ('2926.1', 2926, 26000, 'Axis 2926', 0, 1);
                REPLACE INTO sub_controllers (address, controller_address, description, sub_controller_type) VALUES ('2926.1.1', '2926.1', 'Axis Sub 2926', '26100');
                REPLACE INTO devices (address, sub_controller_address, description, device_type) VALUES ('2926.1.1.D1', '2926.1.1', 'Door 2926', 'Door'), ('2926.1.1.R1', '2926.1.1', 'Reader 2926', 'Reader');
                REPLACE INTO personnel (id, first_name, last_name) VALUES (292926, 'Door', 'Folder')");
            // The same port goes to the runner and into the plug-in host's settings.
            int port = DalleMexRunnerTests.FreePort();
            DalleMexRunnerTests.StartRunner(EnabledService.MilestoneDriver, 30302, 2935, port);
            try
            {
                // The plug-in DLL is loaded from the test's output folder and pointed at the
                // runner by address and port.
                using (var host = ACPluginHost.Load(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "SyteDex.dll"),
                    new Dictionary<string, string> { { "address", "127.0.0.1" }, { "port", port.ToString() } }))
                {
                    // The link's start-up (identification, holder list) comes before the host fetches the configuration.
                    Assert.True(ACPluginHost.WaitFor(() => host.System.CredentialHolderManager.GetCredentialHolder("292926") != null, 40000));
                    // The reader R1 must be listed as a unit, which shows that the seeded devices
                    // reached the plug-in's configuration.
                    Assert.Contains(host.FetchConfiguration(30000).ACElements.OfType<ACUnit>(), u => u.Id == "2926.1.1.R1");
                    // Each command must report success and must also leave its exact line in a
                    // .cm0 file. Lines are compared after trimming.
                    Assert.True(host.System.CommandManager.ExecuteCommand("2926.1.1.D1", "MomentaryUnlock").Success);
                    Assert.True(ACPluginHost.WaitFor(() => Lines(commands).Contains("311 1 0"), 10000));
                    Assert.True(host.System.CommandManager.ExecuteCommand("2926.1.1.D1", "LockDoor").Success);
                    Assert.True(ACPluginHost.WaitFor(() => Lines(commands).Contains("308 1 0 3"), 10000));
                }
            }
            finally
            {
                // The runner for driver 2935 is ended before its rows, its states row and its
                // folder are removed.
                DalleMexRunnerTests.Fin(2935);
                DalleMexRunnerTests.Sql("DELETE FROM devices WHERE address LIKE '2926.1.1.%'; DELETE FROM sub_controllers WHERE address = '2926.1.1'; DELETE FROM controllers WHERE address = '2926.1';" +
                    "DELETE FROM drivers WHERE driver_id IN (2926, 2935); DELETE FROM states WHERE address = '2935'; DELETE FROM personnel WHERE id = 292926");
                // The two GetDirectoryName calls climb from Drivers/2926/Commands to Drivers, so
                // both the door driver's folder and the runner's 2935 folder are deleted
                // recursively.
                foreach (string id in new[] { "2926", "2935" }) Directory.Delete(Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(commands)), id), true);
            }
        }

        [Fact]
        public void TlsSocketSendsNothingPlainBeforeItsTlsStream()
        {
            // Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            var s = new DalleMex.Milestone.MilestoneSocket("127.0.0.1", ((System.Net.IPEndPoint)listener.LocalEndpoint).Port) { SSLEnabled = true };
            // AcceptTcpClient blocks until the socket has connected, so the connection exists
            // before anything is enqueued.
            using (var peer = listener.AcceptTcpClient())
            {
                s.Enqueue(new byte[] { 0x52, 0x43, 0x7C });
                // Poll waits up to one second (1,000,000 microseconds). False means nothing
                // readable arrived and the connection stayed open for that second.
                Assert.False(peer.Client.Poll(1000000, System.Net.Sockets.SelectMode.SelectRead));
            }
            s.Close();
            listener.Stop();
        }

        /// <summary>
        /// Collects every trimmed line of each .cm0 file. A file that throws IOException while
        /// still being written counts as empty for this round, and WaitFor simply polls again.
        /// </summary>
        static List<string> Lines(string folder) =>
            Directory.GetFiles(folder, "*.cm0").SelectMany(f => { try { return File.ReadAllLines(f); } catch (IOException) { return new string[0]; } }).Select(l => l.Trim()).ToList();
    }
}
