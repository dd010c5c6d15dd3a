using UCommon;
using Xunit;

namespace CSharpTests.UCommon034
{
    public class PosixZoneTests
    {
        /// <summary>The POSIX TZ string of a Windows zone is the zone's current rule, as tzdata gives it.</summary>
        [Fact]
        public void WindowsZones_GiveTheirCurrentPosixRule()
        {
            // Daylight saving that ended long ago is no rule now.
            Assert.Equal("IST-5:30", UConverter.WindowsTimezoneToPosix("India Standard Time"));
            Assert.Equal("JST-9", UConverter.WindowsTimezoneToPosix("Tokyo Standard Time"));
            // Both changes on the first Sunday, the end at 3:00.
            Assert.Equal("AEST-10AEDT,M10.1.0,M4.1.0/3", UConverter.WindowsTimezoneToPosix("AUS Eastern Standard Time"));
        }
    }
}
