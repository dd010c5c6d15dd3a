/*
 * Exercises AxisManager end to end against AxisDeviceStandIn devices on loopback, each test with
 * its own port and controller id. A device records each request it handles in Seen, and keeps
 * objects written over SOAP in Stored, keyed by kind and then token. Tests bring a controller
 * online, call a manager method, and poll Seen, Stored or the result strings raised through
 * EventAvailable. Each test that adds a controller removes it and stops its device in finally, so
 * the shared AxisManager.Instance does not keep it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using AxisDevice;
using AxisInterface;
using IS2000Common;
using Xunit;

namespace CSharpTests.AxisInterface021
{
    public class AxisSoapTests
    {
        /// <summary>
        /// Polls done every 200 ms for up to 40 seconds by default and returns false on timeout, so
        /// the caller's Assert.True fails with its message.
        /// </summary>
        static bool Wait(Func<bool> done, int seconds = 40)
        {
            for (var end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(200))
                if (done()) return true;
            return false;
        }

        // The stand-in adds to Seen from its own thread, under a lock on the list.
        static string Joined(List<string> seen) { lock (seen) return string.Join(";", seen); }

        // Starts a stand-in device and brings the controller online through AxisManager (PO001).
        static AxisDeviceStandIn Online(int port, uint id)
        {
            var device = new AxisDeviceStandIn(port, "root", "pass21");
            device.Start();
            bool online = false;
            ISEventHandler handler = (s, e) => { if (e.message.ControllerID == id && e.message.results.Values.Any(r => r.StartsWith("PO001|"))) online = true; };
            AxisManager.Instance.EventAvailable += handler;
            Assert.True(AxisManager.Instance.AddController("127.0.0.1", port, id, false));
            // Credentials go to the id just added, before Start. The wait for PO001 then uses the
            // default 40 seconds.
            AxisManager.Instance.SetCredentials(id, "root", "pass21");
            AxisManager.Instance.Start();
            Assert.True(Wait(() => online));
            // Unsubscribed before returning, so the handler and its captured flag do not outlive
            // this helper.
            AxisManager.Instance.EventAvailable -= handler;
            return device;
        }

        // A credential with card number 0 is stored under its raw value; removing the user removes that token from the device.
        [Fact]
        public void RemoveUser_CardNumberZero_RemovesRawValueCredential()
        {
            var device = Online(18127, 21127u);
            try
            {
                var user = new ISUser();
                // Only CardRaw is set; the wait below expects the credential to be stored under
                // the token ABCD.
                user.Credentials.Add(new ISCredential { CardRaw = "ABCD" });
                AxisManager.Instance.AddOrModifyUser(21127u, new List<ISUser> { user });
                Assert.True(Wait(() => { lock (device.Stored) return device.Stored.ContainsKey("Credential") && device.Stored["Credential"].ContainsKey("ABCD"); }, 15));
                // The same ISUser is passed back, so removal works from the credential it already
                // carries.
                AxisManager.Instance.RemoveUser(21127u, user);
                Assert.True(Wait(() => { lock (device.Stored) return !device.Stored["Credential"].ContainsKey("ABCD"); }, 10));
            }
            finally
            {
                AxisManager.Instance.RemoveController(21127u);
                device.Stop();
            }
        }

        // Removing access level 7 removes its door profile "Access_Level_7_Door1" from the device.
        [Fact]
        public void RemoveAccessLevel_RemovesDoorSuffixedProfile()
        {
            var device = Online(18128, 21128u);
            try
            {
                // Kept as the wrapped array (<AccessProfile><AccessProfile>..) that Mono's WCF reads for this operation's out array.
                lock (device.Stored)
                    device.Stored["AccessProfile"] = new Dictionary<string, System.Xml.Linq.XElement> { { "Access_Level_7_Door1",
                        System.Xml.Linq.XElement.Parse("<AccessProfile><AccessProfile><token>Access_Level_7_Door1</token><Name>Level 7 Door 1</Name></AccessProfile></AccessProfile>") } };
                AxisManager.Instance.RemoveAccessLevel(21128u, 7);
                // On timeout the message is the joined Seen list, showing which requests reached
                // the device.
                Assert.True(Wait(() => { lock (device.Stored) return !device.Stored["AccessProfile"].ContainsKey("Access_Level_7_Door1"); }, 10), Joined(device.Seen));
            }
            finally
            {
                AxisManager.Instance.RemoveController(21128u);
                device.Stop();
            }
        }

        // The controller comes online over CGI + SOAP (door, access point and IO lists), then a momentary unlock
        // queued by AxisManager reaches the device as a SOAP AccessDoor, a user download completes, and an IO line on the event stream comes back as IO002.
        [Fact]
        public void OnlineUnlockAndStreamEvent_RoundTripThroughAxisManager()
        {
            var device = new AxisDeviceStandIn(18121, "root", "pass21");
            device.Start();
            var results = new List<string>();
            ISEventHandler handler = (s, e) => { if (e.message.ControllerID == 21121u) lock (results) results.AddRange(e.message.results.Values); };
            var manager = AxisManager.Instance;
            manager.EventAvailable += handler;
            try
            {
                Assert.True(manager.AddController("127.0.0.1", 18121, 21121u, false));
                manager.SetCredentials(21121u, "root", "pass21");
                manager.Start();
                Assert.True(Wait(() => { lock (results) return results.Any(r => r.StartsWith("PO001|")); }), Joined(device.Seen));
                // GetIoAssignmentList is one of the SOAP calls made while coming online, so its
                // presence shows the IO list was read.
                lock (device.Seen) Assert.Contains("soap GetIoAssignmentList", device.Seen);

                manager.MomentaryUnlockDoor(21121u, 0);
                Assert.True(Wait(() => { lock (device.Seen) return device.Seen.Contains("soap AccessDoor"); }), Joined(device.Seen));

                // A user download sends the credential (token = card number) and completes with the device's count (SE100).
                var user = new ISUser();
                user.AccessLevels.Add(1);
                user.Credentials.Add(new ISCredential { CardNumber = 21001, PIN = "1234" });
                manager.AddOrModifyUser(21121u, new List<ISUser> { user });
                // The expected suffix carries this controller's id, 21121. On timeout the message
                // lists every result received.
                Assert.True(Wait(() => { lock (results) return results.Any(r => r.StartsWith("SE100|") && r.EndsWith("|21121|1|0||")); }, 15), string.Join(";", results));
                // The credential token is the card number as text, 21001.
                Assert.True(device.Stored["Credential"].ContainsKey("21001"));

                // Emit waits until the device has logged a stream request, so the notification
                // goes out after the manager has opened its event stream.
                Assert.True(Wait(() => { lock (device.Seen) return device.Seen.Any(x => x.StartsWith("stream ")); }));
                device.Emit(AxisDeviceStandIn.Notification("tns1:Device/tnsaxis:IO/Port",
                    "<tt:SimpleItem Name=\"port\" Value=\"0\"/>", "<tt:SimpleItem Name=\"state\" Value=\"1\"/>"));
                // Port 0 with state 1 is expected as IO002 with number 1; the batch test shows the
                // same shift, port 2 to 3 and port 3 to 4.
                Assert.True(Wait(() => { lock (results) return results.Any(r => r.StartsWith("IO002|") && r.EndsWith("|IO|1|1")); }, 10));
            }
            finally
            {
                manager.EventAvailable -= handler;
                manager.RemoveController(21121u);
                device.Stop();
            }
        }

        // Panel settings send each door's bolt-out and bolt-in times under their own names.
        [Fact]
        public void PanelSettings_SendBoltTimesUnderTheirNames()
        {
            var device = new AxisDeviceStandIn(18123, "root", "pass21");
            device.Start();
            var manager = AxisManager.Instance;
            try
            {
                Assert.True(manager.AddController("127.0.0.1", 18123, 21123u, false));
                manager.SetCredentials(21123u, "root", "pass21");
                manager.Start();
                Assert.True(Wait(() => { lock (device.Seen) return device.Seen.Contains("soap GetIoAssignmentList"); }), Joined(device.Seen));
                var settings = new AxisPanelSettings();
                // Distinct values of 200 and 100 let the assertions tell bolt-out and bolt-in
                // apart.
                settings.Door1.BoltOutTime = 200;
                settings.Door1.BoltInTime = 100;
                manager.UpdatePanelSettings(21123u, settings);
                System.Xml.Linq.XElement config = null;
                // config is set from inside the lambda through the out value, taking the first
                // DoorConfiguration element stored.
                Assert.True(Wait(() => { lock (device.Seen) return device.Stored.TryGetValue("DoorConfiguration", out var c) && (config = c.Values.FirstOrDefault()) != null; }), Joined(device.Seen));
                // Matches on local names, so namespace prefixes in the stored XML do not matter.
                // ToDictionary throws if a configuration name repeats.
                var values = config.Descendants().Where(e => e.Name.LocalName == "Configuration").ToDictionary(e => e.Elements().First(x => x.Name.LocalName == "Name").Value, e => e.Elements().First(x => x.Name.LocalName == "Value").Value);
                Assert.Equal("200", values["Lock.BoltOutTime"]);
                Assert.Equal("100", values["Lock.BoltInTime"]);
            }
            finally
            {
                manager.RemoveController(21123u);
                device.Stop();
            }
        }

        // Two notifications in one metadata document each come back as their own IO event.
        [Fact]
        public void StreamBatchOfTwoNotifications_ReportsEach()
        {
            var device = new AxisDeviceStandIn(18122, "root", "pass21");
            device.Start();
            var results = new List<string>();
            ISEventHandler handler = (s, e) => { if (e.message.ControllerID == 21122u) lock (results) results.AddRange(e.message.results.Values); };
            var manager = AxisManager.Instance;
            manager.EventAvailable += handler;
            try
            {
                Assert.True(manager.AddController("127.0.0.1", 18122, 21122u, false));
                manager.SetCredentials(21122u, "root", "pass21");
                manager.Start();
                Assert.True(Wait(() => { lock (device.Seen) return device.Seen.Any(x => x.StartsWith("stream ")); }), Joined(device.Seen));
                var first = AxisDeviceStandIn.Notification("tns1:Device/tnsaxis:IO/Port",
                    "<tt:SimpleItem Name=\"port\" Value=\"2\"/>", "<tt:SimpleItem Name=\"state\" Value=\"1\"/>");
                var second = AxisDeviceStandIn.Notification("tns1:Device/tnsaxis:IO/Port",
                    "<tt:SimpleItem Name=\"port\" Value=\"3\"/>", "<tt:SimpleItem Name=\"state\" Value=\"0\"/>");
                // Dropping the first document's closing tag and appending the second from its
                // <tt:Event> onward leaves one MetadataStream holding both events, closed by the
                // second's closing tag.
                device.Emit(first.Replace("</tt:MetadataStream>", "") + second.Substring(second.IndexOf("<tt:Event>")));
                // Only the second event is awaited: state 0 on port 3, expected as IO001 with
                // number 4. The first, state 1 on port 2, is then expected as IO002 with number 3.
                Assert.True(Wait(() => { lock (results) return results.Any(r => r.StartsWith("IO001|") && r.EndsWith("|IO|4|0")); }, 10), string.Join(";", results));
                Assert.Contains(results, r => r.StartsWith("IO002|") && r.EndsWith("|IO|3|1"));
            }
            finally
            {
                manager.EventAvailable -= handler;
                manager.RemoveController(21122u);
                device.Stop();
            }
        }
    }
}
