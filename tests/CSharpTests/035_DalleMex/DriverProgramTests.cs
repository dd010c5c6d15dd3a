using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using Xunit;
using static CSharpTests.DalleMex035.DalleMexRunnerTests;

namespace CSharpTests.DalleMex035
{
    /// <summary>
    /// The driver programs 005, 012 and 002 started under mono-service as the README starts them, on drivers rows 311, 312 and
    /// 315 of this host: `fin` and `driver stop 22000` in controller_commands end what they should.
    /// </summary>
    public class DriverProgramTests
    {
        static readonly string Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));

        /// <summary>Drivers row <paramref name="id"/> of this host for the program's number, then the program under mono-service.</summary>
        static Process StartProgram(string exe, int number, int id, string lockFile, int port = 0)
        {
            Sql($@"DELETE FROM drivers WHERE driver_type = '{number}' OR driver_id = {id};
                INSERT INTO drivers (driver_id, computer_name, driver_type, tcp_listen_port, description) VALUES ({id}, @p, '{number}', {port}, 'Program {id}');
                DELETE FROM controller_commands WHERE address = '{id}' OR address LIKE '{id}.%'", Environment.MachineName);
            File.Delete(lockFile);
            return Process.Start(new ProcessStartInfo("mono-service", $"--no-daemon -l:{lockFile} {Path.Combine(Root, exe)}") { UseShellExecute = false, WorkingDirectory = Root });
        }

        static bool Listening(int port)
        {
            // Looked up without connecting: 005 keeps its not yet identified clients by address, so a probe from 127.0.0.1
            // accepted after the test's own client would take that client's place.
            return System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(e => e.Port == port);
        }

        static void Command(int id, string cmd) => Sql($"INSERT INTO controller_commands (address, cmd) VALUES ('{id}', @p)", cmd);

        static void End(Process p, int id)
        {
            if (!p.HasExited) p.Kill();
            Sql($"DELETE FROM drivers WHERE driver_id = {id}; DELETE FROM controller_commands WHERE address = '{id}'; DELETE FROM states WHERE address = '{id}'; DELETE FROM events WHERE address = '{id}'");
            DeleteDataFolder(id);
        }

        /// <summary>The data folder the runner made for drivers row <paramref name="id"/>.</summary>
        internal static void DeleteDataFolder(int id)
        {
            string folder = Path.Combine(UCommon.UConstants.LocalPath, "Data", "Drivers", id.ToString());
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
        }

        /// <summary>Sends the ACM lines and reads the answers until one starts with <paramref name="last"/> (null: none read).</summary>
        static string[] Acm(NetworkStream s, string last, params string[] lines)
        {
            // One write: data that comes while the server still reads the last lines waits for the next.
            byte[] data = Encoding.UTF8.GetBytes(string.Concat(lines.Select(l => l + "\0")));
            s.Write(data, 0, data.Length);
            if (last == null) return null;
            var got = new StringBuilder();
            var buffer = new byte[65536];
            s.ReadTimeout = 20000;
            while (!got.ToString().Split('\0').Any(m => m.StartsWith(last)))
                got.Append(Encoding.UTF8.GetString(buffer, 0, s.Read(buffer, 0, buffer.Length)));
            return got.ToString().Split('\0');
        }

        [Fact]
        public void MilestoneProgram_ReportsControllerStatus_TakesNoUnknownDriverForAxis_AndEndsOnFin()
        {
            int port = FreePort();
            string drivers = Path.Combine(UCommon.UConstants.RemotePath.Replace('\\', '/'), "Drivers");
            // A door command of an Axis driver (3119, another host's) becomes a command file; one of a driver without a row (3118) none.
            Sql(@"REPLACE INTO controllers (address, driver_id, controller_type, description, dialect, cstatus) VALUES ('311.1', 311, 26000, 'Axis 311', 0, 1);
                DELETE FROM drivers WHERE driver_id IN (3118, 3119); INSERT INTO drivers (driver_id, computer_name, driver_type) VALUES (3119, 'h31-elsewhere', '26000')");
            foreach (string d in new[] { "3118", "3119" }) Directory.CreateDirectory(Path.Combine(drivers, d, "Commands"));
            var p = StartProgram("005_MilestoneDriver/src/bin/Debug/net48/MilestoneDriver.exe", 30302, 311, "/tmp/csharptests311.lock", port);
            try
            {
                Assert.True(WaitFor(() => Listening(port), 40000));
                using (var client = new TcpClient("127.0.0.1", port))
                {
                    var answers = Acm(client.GetStream(), "RR101", "RC600||acm311|", "RC000||||||");
                    Assert.Contains(answers, a => a.StartsWith("RR001|") && a.Contains("|311.1|Axis 311||1|"));
                    Acm(client.GetStream(), null, "RC012||3118.1.1.D1|||", "RC012||3119.1.1.D1|||");
                    Assert.True(WaitFor(() => Directory.GetFiles(Path.Combine(drivers, "3119"), "*.cm0", SearchOption.AllDirectories).Length == 1, 15000));
                    Assert.Empty(Directory.GetFiles(Path.Combine(drivers, "3118"), "*", SearchOption.AllDirectories));
                }
                Command(311, "fin");
                Assert.True(p.WaitForExit(30000));
                Assert.Equal(0, p.ExitCode);
                Assert.False(File.Exists("/tmp/csharptests311.lock"));
                Assert.False(Listening(port));
            }
            finally
            {
                End(p, 311);
                Sql("DELETE FROM controllers WHERE address = '311.1'; DELETE FROM drivers WHERE driver_id = 3119");
                foreach (string d in new[] { "3118", "3119" }) Directory.Delete(Path.Combine(drivers, d), true);
            }
        }

        [Fact]
        public void WebVideoProgram_EndsOnFin_LeavingItsDriverStopped()
        {
            var p = StartProgram("012_VideoDriver/src/bin/Debug/net48/VideoDriver.exe", 30300, 312, "/tmp/csharptests312.lock");
            try
            {
                Assert.True(WaitFor(() => Convert.ToInt32(Scalar("SELECT IFNULL(status, 0) FROM drivers WHERE driver_id = 312")) == 1, 40000));
                Command(312, "fin");
                Assert.True(p.WaitForExit(30000));
                Assert.Equal(0, p.ExitCode);
                Assert.False(File.Exists("/tmp/csharptests312.lock"));
                // The driver's stop set it to 0 after the heartbeat had stopped.
                Assert.Equal(0, Convert.ToInt32(Scalar("SELECT status FROM drivers WHERE driver_id = 312")));
            }
            finally
            {
                End(p, 312);
            }
        }

        [Fact]
        public void DriverStop22000_ClosesThePanelListener()
        {
            var p = StartProgram("002_DrateLixDriver/src/bin/Debug/net48/DrateLixDriver.exe", 22000, 315, "/tmp/csharptests315.lock");
            try
            {
                Assert.True(WaitFor(() => Listening(9723), 40000));
                Command(315, "driver stop 22000");
                Assert.True(WaitFor(() => !Listening(9723), 20000));
                // Its only driver stopped, the service ends; the status is read then, as the driver's stop event sets
                // it after the listener has closed.
                Assert.True(p.WaitForExit(30000));
                Assert.Equal(0, Convert.ToInt32(Scalar("SELECT status FROM drivers WHERE driver_id = 315")));
            }
            finally
            {
                End(p, 315);
            }
        }

        internal static bool WaitFor(Func<bool> f, int ms)
        {
            for (var end = DateTime.Now.AddMilliseconds(ms); DateTime.Now < end; System.Threading.Thread.Sleep(200)) if (f()) return true;
            return f();
        }
    }
}
