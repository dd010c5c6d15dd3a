// Stands in for the TimeZoneConverter.Posix package, which no registry serves: only the one member
// UConverter calls. The Windows zone id goes to its tzdata zone through the served TimeZoneConverter,
// and 028's ISTimeZone reads that zone's POSIX TZ string (e.g. "PST8PDT,M3.2.0,M11.1.0") from tzdata.
namespace TimeZoneConverter.Posix
{
    public static class PosixTimeZone
    {
        public static string FromWindowsTimeZoneId(string windowsTimeZoneId)
        {
            return IS2000Common.ISTimeZone.Instance.GetPOSIXString(TZConvert.WindowsToIana(windowsTimeZoneId));
        }
    }
}
