using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using IS2000Common;
using VELDADEXInterface;
using Xunit;

namespace CSharpTests.VELDADEX032
{
    /// <summary>The manager's queue, watcher and controller links against the dispatch stand-in (RCGIF 47253, ELI 47251).</summary>
    public class VELDADEXManagerTests : IDisposable
    {
        const uint Id = 3201;
        readonly ElevatorDispatch.Dispatcher dispatch = new ElevatorDispatch.Dispatcher(47251, 47253);
        readonly List<string> events = new List<string>();
        readonly VELDADEXManager m = VELDADEXManager.Instance;
        /// <summary>
        /// The flag is static, so Start runs only for the first test instance.
        /// </summary>
        static bool started;

        public VELDADEXManagerTests()
        {
            m.EventAvailable += OnEvent;
            if (!started) m.Start();
            started = true;
            m.AddController("127.0.0.1", "", "127.0.0.1", "", 47253, 0, 47251, 0, Id);
            Assert.True(WaitFor(() => Events("PO001").Count == 2));
        }

        public void Dispose()
        {
            m.RemoveController(Id);
            m.Resume();
            m.EventAvailable -= OnEvent;
            dispatch.Stop();
        }

        void OnEvent(object sender, ISMessageArgs e) { lock (events) events.AddRange(e.message.results.Values); }
        List<string> Events(string code) { lock (events) return events.Where(x => x.StartsWith(code + "|")).ToList(); }
        List<string> Frames(string kind) { lock (dispatch.Received) return dispatch.Received.Where(x => x.Contains(kind)).ToList(); }

        static bool WaitFor(Func<bool> done, int seconds = 10)
        {
            // Checks every 100 ms until the deadline, then gives done one final check.
            for (var t = DateTime.Now.AddSeconds(seconds); DateTime.Now < t; Thread.Sleep(100))
                if (done()) return true;
            return done();
        }

        [Fact]
        public void CallGrantsAndMasksReachTheirLinksAsFrames()
        {
            Assert.Contains(Events("PO001"), x => x.Contains("|" + Id + "|CONTROLLER|127.0.0.1|47253|"));
            var mask = new VELDADEXMask { DOPid = 2, DOPFloorID = 1 };
            mask.Floors.Add(new VELDADEXFloor { FloorID = 3, DestinationFront = true });
            m.CallElevator(Id, 5, 0, 1, 1, 3, 1);
            m.AccessGrantedDOP(Id, 5000, "123", mask);
            m.AccessGrantedCOP(Id, 5000, "123", mask);
            m.SetGlobalDOPMask(Id, ACSState.CONTROL_ON, new List<VELDADEXFloor> { new VELDADEXFloor { FloorID = 1, SourceFront = true } });
            m.GenerateAccessDenied(Id, 2, 1);
            // Four frames are expected on 47251 from the two grants, the mask and the denial, and
            // one frame on 47253 from CallElevator.
            Assert.True(WaitFor(() => Frames("47251 eli").Count == 4 && Frames("47253 call").Count == 1));
            Assert.Contains(" call cmd=1 len=56 ", Frames("47253 call")[0]);
            // Words 2 and 3 of each frame hold cmd and len, and the expected list follows the
            // order of the four calls.
            Assert.Equal(new[] { "cmd=4 len=56", "cmd=6 len=55", "cmd=1 len=37", "cmd=9 len=36" },
                Frames("47251 eli").Select(x => x.Split(' ')[2] + " " + x.Split(' ')[3]).ToArray());
        }

        [Fact]
        public void PauseHoldsCommandsUntilResumeAndUnknownControllerQueuesNothing()
        {
            m.Pause();
            m.CallElevator(Id, 5, 0, 1, 1, 3, 1);
            // Id + 1 was never added, so its call is expected to queue nothing.
            m.CallElevator(Id + 1, 5, 0, 1, 1, 3, 1);
            Thread.Sleep(1500);
            Assert.Empty(Frames("47253 call"));
            m.Resume();
            Assert.True(WaitFor(() => Frames("47253 call").Count == 1));
            // The extra half second lets a second frame appear before Single checks.
            Thread.Sleep(500);
            Assert.Single(Frames("47253 call"));
        }

        [Fact]
        public void LostLinkAndRemovalReportOffline()
        {
            dispatch.Stop();
            m.RemoveController(Id);
            Assert.True(WaitFor(() => Events("PO003").Any(x => x.Contains("|" + Id + "|CONTROLLER|||"))));
        }
    }
}
