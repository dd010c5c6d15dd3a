/*
 * Runs BoschManager against PanelStandIn panels on loopback, one per test, each with its own
 * controller id. Every result from the manager lands in one static queue. WaitFor searches that
 * queue for the first string from an id with a given prefix. Nothing is ever removed from the
 * queue, so each test filters by its own id. Tests connect, wait for PO001, issue commands, then
 * check both the results and the panel's recorded state.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using DalteDor;
using DalteDor.Enums;
using IS2000Common;
using BoschPanelStandIn;
using Xunit;

namespace CSharpTests.DalteDor024
{
    public class BoschManagerTests
    {
        static readonly ConcurrentQueue<Tuple<uint, string>> Results = new ConcurrentQueue<Tuple<uint, string>>();
        /// <summary>
        /// The subscription and Start run once, the first time Started.Value is read, however many
        /// tests call Connect.
        /// </summary>
        static readonly Lazy<bool> Started = new Lazy<bool>(() =>
        {
            BoschManager.Instance.EventAvailable += (s, e) =>
            {
                foreach (var r in e.message.results.Values) Results.Enqueue(Tuple.Create(e.message.ControllerID, r));
            };
            BoschManager.Instance.Start();
            return true;
        });

        static PanelStandIn Connect(uint id, string managerPass, string panelPass = "Bosch_Auto")
        {
            var b = Started.Value;
            var panel = new PanelStandIn(0, panelPass);
            panel.Start();
            // The manager is given panel.Port, read after the panel has started.
            BoschManager.Instance.AddController(id, "127.0.0.1", panel.Port, managerPass);
            return panel;
        }

        static string WaitFor(uint id, string prefix, int seconds = 25)
        {
            var end = DateTime.Now.AddSeconds(seconds);
            while (DateTime.Now < end)
            {
                // Enumerating a ConcurrentQueue walks a snapshot, so the handler can keep
                // enqueuing while this search runs.
                var hit = Results.FirstOrDefault(r => r.Item1 == id && r.Item2.StartsWith(prefix));
                if (hit != null) return hit.Item2;
                Thread.Sleep(100);
            }
            return null;
        }

        [Fact]
        public void PanelComesOnlineAndReportsCapacitiesAndStatus()
        {
            var panel = Connect(24001, "Bosch_Auto");
            Assert.NotNull(WaitFor(24001, "PO001|"));
            var se007 = WaitFor(24001, "SE007|");
            Assert.Contains("|B5512|", se007);
            Assert.EndsWith("|8|16|8|20|1|1|", se007);
            Assert.Equal("AreaStatus|8|1||||", WaitFor(24001, "AreaStatus|8|"));
            Assert.Equal("PointStatus|16|3|||", WaitFor(24001, "PointStatus|16|"));
            Assert.NotNull(WaitFor(24001, "DoorStatus|1|1"));
            BoschManager.Instance.RemoveController(24001);
            panel.Stop();
        }

        [Fact]
        public void WrongPasscodeGivesAuthenticationError()
        {
            // The manager offers Bosch_Auto while the panel expects OtherCode, so PO004 is
            // expected and PO001 must not appear within 3 seconds.
            var panel = Connect(24002, "Bosch_Auto", "OtherCode");
            Assert.NotNull(WaitFor(24002, "PO004|"));
            Assert.Null(WaitFor(24002, "PO001|", 3));
            BoschManager.Instance.RemoveController(24002);
            panel.Stop();
        }

        [Fact]
        public void CommandsReachThePanelAndItsEventsComeBack()
        {
            var panel = Connect(24003, "Bosch_Auto");
            Assert.NotNull(WaitFor(24003, "PO001|"));
            BoschManager.Instance.ArmArea(24003, 3, BoschAreaMode.ExitArea);
            BoschManager.Instance.BypassPoint(24003, 5);
            BoschManager.Instance.SetOutput(24003, 2, true);
            // The panel's event log comes back as raw BH events: code|time|slot2|code1|code2|slot5
            Assert.EndsWith("|2|0|0|0", WaitFor(24003, "BH054|"));
            Assert.EndsWith("|0|4|0|0", WaitFor(24003, "BH035|"));
            Assert.EndsWith("|0|0|0|1", WaitFor(24003, "BH040|"));
            // ExitArea sent for area 3 is expected to leave the panel's area 3 status at
            // Master_Delay_Arm.
            Assert.Equal((byte)BoschAreaMode.Master_Delay_Arm, panel.AreaStatus[3]);
            Assert.Contains((ushort)5, panel.Bypassed);
            Assert.True(panel.OutputOn[2]);
            BoschManager.Instance.RemoveController(24003);
            panel.Stop();
        }

        [Fact]
        public void DownloadedUserReadsBackWithCardAndPin()
        {
            var panel = Connect(24004, "Bosch_Auto");
            Assert.NotNull(WaitFor(24004, "PO001|"));
            var user = new BoschUser { UserID = 7, GroupID = 1, Passcode = "1234", Username = "Ann", CardNumber = 0x01020304, FacilityCode = 9 };
            user.AuthorityLevels[1] = 2;
            BoschManager.Instance.DownloadUser(24004, user);
            Assert.NotNull(WaitFor(24004, "SE062|"));
            BoschManager.Instance.GetUserInfo(24004);
            Assert.StartsWith("UserInfo|7|Ann|1|1234|2|0|", WaitFor(24004, "UserInfo|7|"));
            // CardNumber 0x01020304 is expected back in decimal as 16909060, after facility code
            // 9.
            Assert.Equal("UserCredentialInfo|7|0|00000000|9|0|16909060|", WaitFor(24004, "UserCredentialInfo|7|"));
            BoschManager.Instance.RemoveController(24004);
            panel.Stop();
        }
    }
}
