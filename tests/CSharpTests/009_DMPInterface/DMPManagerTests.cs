using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DMPInterface;
using DMPInterface.Enums;
using IS2000Common;
using Xunit;

namespace CSharpTests.DMPInterface009
{
    public class DMPManagerTests
    {
        private static List<string> Events(uint id)
        {
            var got = new List<string>();
            DMPManager.Instance.EventAvailable += (s, e) =>
            {
                if (e.message.ControllerID == id) lock (got) got.AddRange(e.message.results.Values);
            };
            return got;
        }

        private static bool Wait(List<string> got, string prefix)
        {
            for (int i = 0; i < 50; i++)
            {
                lock (got) if (got.Any(r => r.StartsWith(prefix))) return true;
                Thread.Sleep(100);
            }
            return false;
        }

        [Fact]
        public void PanelComesOnlineAndArmingComesBackAsAreaEvent()
        {
            var panel = new DMPPanelStandIn.Panel(0, "pw");
            panel.Start();
            var got = Events(901);
            DMPManager.Instance.Start();
            try
            {
                Assert.True(DMPManager.Instance.AddController(901, "127.0.0.1", panel.Port, "555", "pw"));
                Assert.True(Wait(got, "PO001|"));
                Assert.True(Wait(got, "SE007|"));
                DMPManager.Instance.ArmArea(901, 2, DmpAreaMode.Home);
                DMPManager.Instance.SetOutput(901, "003", DMPOutputMode.OFF);
                Assert.True(Wait(got, "SA001|"));
                Assert.True(Wait(got, "OO001|"));
                Assert.Equal("2", got.First(r => r.StartsWith("SA001|")).Split('|')[3]);
                Assert.Contains("!C02,NH", panel.Received);
                Assert.Contains("!Q003,O", panel.Received);
            }
            finally
            {
                DMPManager.Instance.RemoveController(901);
                panel.Stop();
            }
        }

        [Fact]
        public void RefusedPasscodeGoesOffline()
        {
            var panel = new DMPPanelStandIn.Panel(0, "right");
            panel.Start();
            var got = Events(902);
            try
            {
                DMPManager.Instance.AddController(902, "127.0.0.1", panel.Port, "1", "wrong");
                Assert.True(Wait(got, "PO003|"));
                Assert.DoesNotContain(got, r => r.StartsWith("PO001|"));
            }
            finally
            {
                DMPManager.Instance.RemoveController(902);
                panel.Stop();
            }
        }
    }
}
