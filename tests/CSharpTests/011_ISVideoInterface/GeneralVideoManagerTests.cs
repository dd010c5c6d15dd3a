using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using IS2000Common;
using IS2000Common.Enums;
using ISVideoInterface;
using Xunit;

namespace CSharpTests.ISVideoInterface011
{
    public class GeneralVideoManagerTests
    {
        static List<string> Collect(uint controllerID)
        {
            var seen = new List<string>();
            GeneralVideoManager.Instance.EventAvailable += (s, e) =>
            {
                if (e.message.ControllerID == controllerID)
                    lock (seen) seen.AddRange(e.message.results.Values);
            };
            GeneralVideoManager.Instance.Start();
            return seen;
        }

        static bool WaitFor(List<string> seen, Func<List<string>, bool> done, int seconds = 10)
        {
            for (var t = DateTime.Now.AddSeconds(seconds); DateTime.Now < t; Thread.Sleep(100))
                lock (seen) if (done(seen)) return true;
            lock (seen) return done(seen);
        }

        static Dictionary<string, string> At(int port) =>
            new Dictionary<string, string> { { "UserName", "u" }, { "Password", "p" }, { "Address", "127.0.0.1" }, { "Port", port.ToString() } };

        [Fact]
        public void CameraListAskedBeforeConnectArrivesWithOnlineAndAccessEvents()
        {
            var server = new VideoServer.Server(47321, "Lobby", "Dock");
            var seen = Collect(9011);
            Assert.True(GeneralVideoManager.Instance.AddController(9011, VideoServerType.Genetec, At(47321)));
            GeneralVideoManager.Instance.GetCameraList(9011);
            Assert.True(WaitFor(seen, l => l.Count(x => x.StartsWith("SE099|")) == 2));
            Assert.Contains(seen, x => x.StartsWith("PO001|"));
            Assert.Contains(seen, x => x.StartsWith("SE007|") && x.EndsWith("|9011|VS-47321|0||1.0"));
            Assert.EndsWith("|9011|vs47321|Dock|cam2|", seen.Last(x => x.StartsWith("SE099|")));
            server.AddEvent("RO009", 1, "4242");
            Assert.True(WaitFor(seen, l => l.Any(x => x.StartsWith("RO009|") && x.EndsWith("|9011||1|4242|"))));
            Assert.True(GeneralVideoManager.Instance.RemoveController(9011));
            server.Stop();
        }

        [Fact]
        public void OfflineOnlyAfterTheServerWasOnline()
        {
            var seen = Collect(9012);
            GeneralVideoManager.Instance.AddController(9012, VideoServerType.Pelco, At(47322));
            Thread.Sleep(2500);
            lock (seen) Assert.Empty(seen);   // never reached: no PO003
            var server = new VideoServer.Server(47322);
            Assert.True(WaitFor(seen, l => l.Any(x => x.StartsWith("PO001|"))));
            server.Stop();
            Assert.True(WaitFor(seen, l => l.Any(x => x.StartsWith("PO003|"))));
            GeneralVideoManager.Instance.RemoveController(9012);
        }
    }
}
