/*
 * Drives the shared WAPManager singleton against WAPStandIn devices on loopback and checks what
 * comes back through its EventAvailable event. Each test subscribes a handler and registers a
 * device under its own controller id. It then issues commands and polls a list filled by the
 * handler until the expected message type appears. The finally block unsubscribes, removes the
 * device and stops it, so later tests start without it. The last test also checks the default
 * ordering of OnityAutomaticLockMode steps.
 */
using OnityInterface;
using OnityWAP;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Xunit;

namespace CSharpTests.OnityInterface016
{
    public class WAPManagerTests
    {
        /// <summary>
        /// Polls f up to 100 times with 50 ms sleeps, about five seconds, then returns one last
        /// evaluation, so a condition met during the final sleep still counts.
        /// </summary>
        static bool WaitFor(System.Func<bool> f) { for (int i = 0; i < 100 && !f(); i++) Thread.Sleep(50); return f(); }

        [Fact]
        public void WapRegistersAnswersConfigAndTakesLockCommands()
        {
            var wap = new WAPStandIn(0) { Locks = new[] { "37" }, Serial = "S16" };
            var got = new List<IS2000Common.ISMessage>();
            // The handler's adds and the test's polling reads both lock got, so the two never
            // touch the list at the same time.
            WAPManager.ISEventHandler h = (s, e) => { lock (got) got.Add(e.message); };
            WAPManager.Instance.EventAvailable += h;
            try
            {
                WAPManager.Instance.AddWAP("127.0.0.1", wap.Port, 160);
                WAPManager.Instance.GetWAPConfig(160);
                Assert.True(WaitFor(() => { lock (got) return got.Any(m => m.results["type"] == "CONFIG"); }));
                var config = got.First(m => m.results["type"] == "CONFIG");
                Assert.Equal(160u, config.ControllerID);
                Assert.Equal("S16", config.results["serial"]);
                Assert.Equal("37", config.results["locks"]);

                WAPManager.Instance.UpdateDoorSettings(160, 37, new LockSettings { lockName = "Room 101", standardOpenTime = 6 });
                WAPManager.Instance.AddOrModifyUser(160, 37, 6, 1, OnityDateFormat.European,
                    new List<OnityUser> { new OnityUser { badgeID = 1234, issueCode = 2 }, new OnityUser { badgeID = 99 } });
                // Of the two users just added, only badge 99 is named here, so the later check
                // expects badge 1234 alone to remain on lock 37.
                WAPManager.Instance.DeleteUser(160, 37, 6, new List<ulong> { 99, 0 });
                WAPManager.Instance.OpenLock(160, 37);
                // The user and settings assertions below run only after an AUDIT message has
                // arrived. The settings check expects the lock name URL-encoded, with the space as
                // %20.
                Assert.True(WaitFor(() => { lock (got) return got.Any(m => m.results["type"] == "AUDIT"); }));
                Assert.Equal(new[] { "1234" }, wap.Users["37"]);
                Assert.Contains("lockName=Room%20101", wap.Settings["37"]);
                Assert.Equal("UNLOCK_CMD", got.First(m => m.results["type"] == "AUDIT").results["event"]);
                Assert.Equal(37u, got.First(m => m.results["type"] == "AUDIT").DeviceID);
            }
            finally { WAPManager.Instance.EventAvailable -= h; WAPManager.Instance.RemoveWAP(160); wap.Stop(); }
        }

        [Fact]
        public void DroppedWapIsReportedOfflineAndModeStepsSortByTime()
        {
            var wap = new WAPStandIn(0);
            var types = new List<string>();
            // Only messages for controller 161 are kept, because WAPManager.Instance is shared and
            // other registrations raise events through the same event.
            WAPManager.ISEventHandler h = (s, e) => { if (e.message.ControllerID == 161) lock (types) types.Add(e.message.results["type"]); };
            WAPManager.Instance.EventAvailable += h;
            try
            {
                WAPManager.Instance.AddWAP("127.0.0.1", wap.Port, 161);
                Assert.True(WaitFor(() => { lock (types) return types.Contains("ONLINE"); }));
                wap.Stop();
                Assert.True(WaitFor(() => { lock (types) return types.Contains("OFFLINE"); }));
            }
            finally { WAPManager.Instance.EventAvailable -= h; WAPManager.Instance.RemoveWAP(161); }

            var steps = new List<OnityAutomaticLockMode> { new OnityAutomaticLockMode { startHours = 17 }, new OnityAutomaticLockMode { startHours = 8, startMinutes = 30 } };
            // Sort uses the type's default comparison; the assertion expects the 8:30 step ahead
            // of the 17:00 one.
            steps.Sort();
            Assert.Equal(8, steps[0].startHours);
        }
    }
}
