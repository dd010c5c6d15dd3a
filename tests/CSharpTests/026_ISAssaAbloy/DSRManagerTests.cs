using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using IS2000Common;
using IS2000Common.AccessControl;
using IS2000Common.Enums;
using ISAssaAbloy;
using Xunit;

namespace CSharpTests.AssaAbloy026
{
    /// <summary>DSRManager with one DSR8 controller against the door service router stand-in.</summary>
    public class DSRManagerTests
    {
        const uint Id = 2601;
        const string Door = "lock-026-1";
        static readonly object started = new object();
        static DoorServiceRouter.Router router;
        static readonly List<string> events = new List<string>();
        static DSRManager Manager { get { return DSRManager.Instance; } }

        public DSRManagerTests()
        {
            lock (started)
            {
                // xUnit builds a new instance for every test, so this check limits the router and
                // manager setup to the first one.
                if (router != null) return;
                router = new DoorServiceRouter.Router(18026, Door);
                router.Start();
                Manager.CallbackPort = 19026;
                Manager.CallbackUrl = "127.0.0.1";
                // The manager is a shared singleton, so results from other controllers are
                // filtered out by ID.
                Manager.EventAvailable += (s, e) => { if (e.message.ControllerID == Id) lock (events) events.AddRange(e.message.results.Values); };
                Manager.Start();
                Assert.True(Manager.AddController("127.0.0.1", 18026, Id));
                // Online once the router answers getStatus; then the callback is registered and the doors are listed.
                Wait(() => Event("PO001") && router.CallbackAddress != null && router.WaitFor("listAllAccessPoints", 0) != null);
            }
        }

        static void Wait(Func<bool> done, int seconds = 20)
        {
            // Polls every 100 ms until done or the deadline. The final Assert checks again, so a
            // condition met at the last moment still passes and a timeout fails the test.
            for (var t = DateTime.Now.AddSeconds(seconds); DateTime.Now < t && !done();) Thread.Sleep(100);
            Assert.True(done());
        }

        /// <summary>
        /// True when any collected result starts with the code plus '|' and contains text anywhere;
        /// an empty text matches any such result.
        /// </summary>
        static bool Event(string code, string text = "") { lock (events) return events.Any(e => e.StartsWith(code + "|") && e.Contains(text)); }

        /// <summary>
        /// Builds one enabled user with a single credential (the given card, facility 12, PIN 4321)
        /// and one access level.
        /// </summary>
        static ISUser User(ulong card, ushort level)
        {
            var u = new ISUser() { UserEnabled = true, FirstName = "T", LastName = "026" };
            u.AddCredential(new ISCredential() { CardNumber = card, FacilityCode = 12, PIN = "4321" });
            u.AddAccessLevel(level);
            return u;
        }

        [Fact]
        public void UserAndAccessLevelDownloadReachTheRouter()
        {
            var level = new ISAccessLevel() { AccessLevelID = 5 };
            level.AddTimeSchedule(1, new[] { Door });
            Manager.AddOrModifyAccessLevel(Id, new List<ISAccessLevel>() { level });
            // One schedule on one door is expected to give two Authorization entities; the one
            // with the id below must name the door and the schedule id shown.
            Wait(() => router.Entities("Authorization").Count == 2);
            var auth = router.Entities("Authorization").Single(a => (string)a.Element("id") == "00000000-0000-0002-0005-000000000001");
            Assert.Equal(Door, (string)auth.Element("accessPointId"));
            Assert.Equal("00000000-0000-0006-0000-000000000001", (string)auth.Element("scheduleId"));

            Manager.AddOrModifyUser(Id, new List<ISUser>() { User(0x1234, 5) });
            // The expected id ends in the card's hex digits, and card 0x99 below likewise gives
            // ...0099.
            string userId = "00000000-0000-0001-0000-000000001234";
            Wait(() => router.Entities("Authorization").Any(a => a.Elements("userId").Any(u => u.Value == userId)));
            var user = router.Entities("User").Single(u => (string)u.Element("id") == userId);
            // Card 0x1234 goes out as decimal 4660, followed by the PIN as a second credential
            // value.
            Assert.Equal(new[] { "4660", "4321" }, user.Elements("credentials").Select(c => c.Element("value").Value));
            // Not VIP: only the normal authorization holds the user.
            Assert.Single(router.Entities("Authorization").Where(a => a.Elements("userId").Any()));

            // A full download removes the router users that are not in it.
            Manager.FullDownloadUsers(Id, new List<ISUser>() { User(0x99, 5) });
            // Only the 0x99 user may remain, so the 0x1234 user added earlier must have been
            // deleted.
            Wait(() => router.Entities("User").Select(u => (string)u.Element("id")).SequenceEqual(new[] { "00000000-0000-0001-0000-000000000099" }));
        }

        [Fact]
        public void MomentaryUnlockAndReaderModeReachTheRouter()
        {
            Manager.MomentaryUnlockDoor(Id, Door, 5000);
            // Expects a pulseOpen request carrying the door and the 5000 ms duration passed to
            // MomentaryUnlockDoor.
            var pulse = router.WaitFor("pulseOpen", 5000);
            Assert.Equal(Door, (string)pulse.Body.Element("accessPointId"));
            Assert.Equal("5000", (string)pulse.Body.Element("duration"));

            Manager.ChangeReaderMode(Id, Door, ISReaderMode.CardAndPIN);
            // CardAndPIN is expected to send a lock request and leave one AccessPointMode entity
            // of the primary-then-secondary type.
            Assert.Equal(Door, (string)router.WaitFor("lock", 5000).Body.Element("accessPointId"));
            var mode = router.Entities("AccessPointMode").Single();
            Assert.Equal("ACCESSMODE_PRIMARY_THEN_SECONDARY", (string)mode.Element("accessPointModeType"));
            // Unlocked takes the door out of the always-on mode and unlocks it.
            Manager.ChangeReaderMode(Id, Door, ISReaderMode.Unlocked);
            Assert.NotNull(router.WaitFor("unlock", 5000));
            // Polled because the mode entity loses its door only after the unlock request has been
            // seen.
            Wait(() => !router.Entities("AccessPointMode").Single().Elements("accessPointIds").Any());
        }

        [Fact]
        public void RouterEventBecomesAnISMessage()
        {
            // The user id's last group, hex 2a, is 42, the number expected in the RO001 result.
            var data = new XElement("logData", new XElement("name", "userId"), new XElement("value", new XElement("stringValue", "00000000-0000-0001-0000-00000000002a")));
            // Posts two log entries in one callback; only ACCESS_GRANTED should produce a result.
            string answer = router.PostCallback("newEvent", DoorServiceRouter.Router.LogEntry(Door, "ACCESS_GRANTED", DateTime.Now, data),
                DoorServiceRouter.Router.LogEntry(Door, "BATTERY_WARN", DateTime.Now));
            Assert.Contains("newEventResponse", answer);
            Wait(() => Event("RO001", "|READER|" + Door + "|42|"));
            // Gives the battery entry time to raise an event, if it were going to, before the next
            // post.
            Thread.Sleep(300);
            // Codes without an event (battery) raise none; a lock the router never listed is not routed.
            router.PostCallback("newEvent", DoorServiceRouter.Router.LogEntry("lock-unknown", "DOOR_FORCED", DateTime.Now));
            Thread.Sleep(500);
            // Exactly one RO or IO result, the granted access, shows that neither the battery
            // warning nor the unknown lock's forced door raised one.
            lock (events) Assert.Equal(1, events.Count(e => e.StartsWith("RO") || e.StartsWith("IO")));
        }
    }
}
