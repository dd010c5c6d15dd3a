/*
 * Hosts an AxVideoPlayer in a WinForms Form and checks two things. Calls on the wrapper must reach
 * the VideoPlayerClass behind it, which logs each call in Calls. Status events raised by that
 * class must come back through the wrapper's events. Both tests add the player to a form and show
 * it before using the control.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using AxVICONNETCONTROLLib;
using VICONNETCONTROLLib;
using Xunit;

namespace CSharpTests.AxVICONNETCONTROLLib
{
    // AxHost needs a display: the test run goes under xvfb-run.
    public class AxVideoPlayerTests
    {
        [Fact]
        public void FormHostsThePlayerThatLogsInSelectsACameraAndGetsStatusEvents()
        {
            var events = new List<string>();
            using (var form = new Form())
            {
                var player = new AxVideoPlayer { Dock = DockStyle.Fill };
                // Before the player is sited on a form its ActiveX control does not exist, so a
                // call throws InvalidActiveXStateException.
                Assert.Throws<AxHost.InvalidActiveXStateException>(() => player.Login("u", "p"));
                form.Controls.Add(player);
                player.OnSiteUp += (s, e) => events.Add("up " + e.bstrSiteName);
                player.OnDeviceOnline += (s, e) => events.Add("online " + e.bstrSiteName + " " + e.nCameraNumber);
                player.OnDeviceOffline += (s, e) => events.Add("offline " + e.bstrSiteName + " " + e.nCameraNumber);
                player.OnSiteDown += (s, e) => events.Add("down " + e.bstrSiteName);
                form.Show();
                var control = (VideoPlayerClass)player.GetOcx();
                // The site and its two camera names are added straight on the control, so the
                // lookups below have data.
                control.AddSite("Lobby", "Door cam", "Desk cam");

                player.InitializeViconNet(127, 0, 0, 1);
                player.Login("operator", "secret");
                player.SiteName = "Lobby";
                player.CameraNumber = 2;
                // Camera 2 is expected online and 7 offline; the name lookup expects camera 2 to
                // be the second name passed to AddSite.
                player.CameraNumber = 7;
                Assert.Equal("Desk cam", player.GetCameraNameFromCameraID("Lobby", 2));
                Assert.Equal(SiteStatus.Up, player.SiteStatus);
                player.TerminateViconNet();

                Assert.Equal(new[] { "up Lobby", "online Lobby 2", "offline Lobby 7", "down Lobby" }, events);
                Assert.Contains("Login(operator, secret)", control.Calls);
            }
        }

        [Fact]
        public void LivePlaybackAndPtzCallsReachTheControl()
        {
            using (var form = new Form())
            {
                var player = new AxVideoPlayer();
                form.Controls.Add(player);
                form.Show();
                var control = (VideoPlayerClass)player.GetOcx();
                bool finished = false;
                player.OnPlaybackFinished += (s, e) => finished = true;

                player.StartLiveVideo();
                Assert.Equal(PlayerType.Live, player.VideoMode);
                player.PTZCameraPanLeftTiltUp(30, 40);
                player.PTZCameraSetPreset(3);
                player.PTZCameraMoveToPreset(3);
                player.StartPlaybackMode();
                player.GoPlaybackToTime(2024, 5, 6, 7, 8, 9);
                player.StepFrameForward();
                int y, mo, d, h, mi, s, ms;
                player.GetCurrentPlaybackTimeValue(out y, out mo, out d, out h, out mi, out s, out ms);
                player.StopPlaybackMode();

                // One StepFrameForward after GoPlaybackToTime moves the seconds from 9 to 10; the
                // other fields stay as set.
                Assert.Equal(new[] { 2024, 5, 6, 7, 8, 10 }, new[] { y, mo, d, h, mi, s });
                Assert.True(finished);
                // Only the first five logged calls are compared. MoveToPreset is logged with set
                // for preset 3, which was set just before.
                Assert.Equal(new[] { "StartLiveVideoEx(1, 0)", "PTZCameraPanLeftTiltUp(30, 40)", "PTZCameraSetPreset(3)", "PTZCameraMoveToPreset(3, set)", "StartPlayback(60)" },
                    control.Calls.GetRange(0, 5));
            }
        }
    }
}
