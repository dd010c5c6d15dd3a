using System.Collections.Generic;
using System.Linq;
using AxisInterface;
using IS2000Common;
using Xunit;

namespace CSharpTests.AxisInterface021
{
    public class AxisManagerTests
    {
        // Adding an A1001 builds its service clients and event parser; a second add of the same id is refused.
        [Fact]
        public void AddController_BuildsControllerOnceAndRemoves()
        {
            var manager = AxisManager.Instance;
            Assert.True(manager.AddController("127.0.0.1", 18021, 21001u, false));
            Assert.False(manager.AddController("127.0.0.1", 18021, 21001u, false));
            manager.RemoveController(21001u);
            Assert.True(manager.AddController("127.0.0.1", 18021, 21001u, false));
            manager.RemoveController(21001u);
        }

        // Removing an A9188 station reports it offline (PO003) with the station's address.
        [Fact]
        public void RemoveA9188Controller_OfflineMessageCarriesAddress()
        {
            var manager = AxisManager.Instance;
            var messages = new List<ISMessage>();
            ISEventHandler handler = (s, e) => { if (e.message.ControllerID == 21003u) messages.Add(e.message); };
            manager.EventAvailable += handler;
            try
            {
                Assert.True(manager.AddA9188Controller("127.0.0.1", 18023, 21003u));
                manager.RemoveController(21003u);
            }
            finally { manager.EventAvailable -= handler; }
            Assert.Equal("127.0.0.1", messages.Single(m => m.results.Values.Any(r => r.StartsWith("PO003|"))).IPAddress);
        }
    }
}
