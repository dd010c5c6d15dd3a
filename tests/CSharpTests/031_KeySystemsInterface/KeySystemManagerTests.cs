using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using IS2000Common;
using KeySystemsInterface;
using Xunit;

namespace CSharpTests.KeySystems031
{
    public class KeySystemManagerTests
    {
        /// <summary>
        /// These are static because xUnit makes a new instance for each test while the manager is
        /// one shared singleton; the lock keeps Start to a single call even if tests run in
        /// parallel.
        /// </summary>
        static readonly object started = new object();
        static bool running;
        readonly List<string> events = new List<string>();

        KeyCabinet.Cabinet Connect(uint id)
        {
            lock (started)
                if (!running) { KeySystemManager.Instance.Start(); running = true; }
            var cab = new KeyCabinet.Cabinet(0, 4) { PanelId = "T031-" + id };
            // Results for other controllers are dropped by comparing ids, and the lock guards
            // events against reads from the test thread.
            KeySystemManager.Instance.EventAvailable += (s, e) => { if (e.message.ControllerID == id) lock (events) events.AddRange(e.message.results.Values); };
            Assert.True(KeySystemManager.Instance.AddController(id, "127.0.0.1", cab.Port, "admin", "pw"));
            // Connect returns only after the cabinet has received the set-datetime line.
            Wait(() => { lock (cab.Received) return cab.Received.Any(l => l.StartsWith("<panel type=set name=datetime>")); });
            return cab;
        }

        static void Wait(Func<bool> done, int seconds = 20)
        {
            // Polls every 100 ms until done or the deadline passes, then asserts done once more,
            // so a success that arrives just at the deadline still passes.
            for (var t = DateTime.Now.AddSeconds(seconds); DateTime.Now < t && !done();) Thread.Sleep(100);
            Assert.True(done());
        }

        /// <summary>
        /// A code matches only as a prefix followed by '|', so "RO06" does not match an "RO062|..."
        /// line.
        /// </summary>
        bool Event(string code) { lock (events) return events.Any(e => e.StartsWith(code + "|")); }

        [Fact]
        public void CabinetComesOnlineAndTimeIsSet()
        {
            var cab = Connect(3101);
            Assert.True(Event("PO001") && Event("SE007"));
            KeySystemManager.Instance.RemoveController(3101);
            cab.Stop();
        }

        [Fact]
        public void UsersAccessLevelsCardFormatsAndKeyTimeoutsDownload()
        {
            var cab = Connect(3102);
            KeySystemManager.Instance.DownloadAccessLevels(3102, new List<KeySystemAccessLevel> {
                new KeySystemAccessLevel { AccessLevel = 2, KeyList = new List<int> { 1, 3 }, MondayStart = 830, MondayStop = 1715 } });
            KeySystemManager.Instance.FullDownloadUsers(3102, new List<KeySystemUser> {
                new KeySystemUser { UserID = "77", FirstName = "Ann", LastName = "Lee", CardNumber = 1234, FacilityCode = 5, AccessLevel = 2 } });
            KeySystemManager.Instance.ModifyCardFormat(3102, 0, new List<ISCardFormat> { new ISCardFormat { ID = 0, NumBits = 26, CardNumberOffset = 9, CardNumberBits = 16, FacilityCodeOffset = 1, FacilityCodeBits = 8 } });
            KeySystemManager.Instance.SetKeyProperties(3102, new List<KeySystemKey> { new KeySystemKey { KeyNumber = 3, MaxTimeout = 90 } });
            // The test waits up to 40 seconds for SE060 after all four downloads have been queued.
            Wait(() => Event("SE060"), 40);
            Assert.Equal("1,3", cab.Groups["Access_Level_2"]);
            lock (cab.Received) Assert.Contains("<user type=add userid=77 priv=0001 sc=5 extid=1234 group=Access_Level_2 activate=1>Ann Lee</user>", cab.Received);
            // The double space after type=add is part of the expected text and must match exactly.
            lock (cab.Received) Assert.Contains("<group type=add  priv=0001 tzlist=s1-08-30-e1-17-15 keylist=1,3>Access_Level_2</group>", cab.Received);
            lock (cab.Received) Assert.Contains("<panel type=set name=c_id>10-25</panel>", cab.Received);
            Assert.Equal("90", cab.KeyTimeouts["3"]);
            Assert.True(Event("SE068") && Event("SE062"));
            KeySystemManager.Instance.RemoveController(3102);
            cab.Stop();
        }

        [Fact]
        public void CommandThatFailsToBuildDoesNotStallTheQueue()
        {
            var cab = Connect(3104);
            // No access level and no key list: building the user's command throws.
            KeySystemManager.Instance.AddOrModifyUser(3104, new KeySystemUser { UserID = "78", KeyList = null });
            KeySystemManager.Instance.UnlockAsset(3104, 2);
            Wait(() => Event("OO006"));
            KeySystemManager.Instance.RemoveController(3104);
            cab.Stop();
        }

        [Fact]
        public void AssetUnlockAndKeyEventsBecomeISEvents()
        {
            var cab = Connect(3103);
            KeySystemManager.Instance.UnlockAsset(3103, 2);
            Wait(() => Event("OO006"));
            Assert.Contains("2", cab.LitKeys);
            cab.Send("<keyevent pos=2 userid=t77 date=2024-05-06 time=10:11:12>removed</keyevent>");
            cab.Send("<doorevent userid=t77 date=2024-05-06 time=10:11:13>opened</doorevent>");
            Wait(() => Event("RO062") && Event("IO012"));
            // The cabinet's user t77 is expected as 77, followed by key position 2, with two
            // spaces between the date and the time.
            lock (events) Assert.Contains(events, e => e.StartsWith("RO062|May 06, 2024  10:11:12|3103|127.0.0.1|77|2|"));
            KeySystemManager.Instance.RemoveController(3103);
            cab.Stop();
        }
    }
}
