/*
 * Shared event delegate for IS messages and a time zone format choice.
 */
namespace IS2000Common
{
    public delegate void ISEventHandler(object sender, ISMessageArgs e);

    public enum ISTimeZoneType
    {
        Windows = 0,
        POSIX = 1,
    }
}
