using AxisInterface;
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
    }
}
