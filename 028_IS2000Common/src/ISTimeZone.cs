/*
 * Turns the Windows time zone names stored by IS2000 into POSIX TZ rules and computes local times
 * from them. GetPOSIXString maps a Windows name to a tzdata name, or uses an unknown name as a
 * tzdata path as given, and returns the last line of that zone file. ToLocal, used by both public
 * time methods, parses such a string into a Rule and adds either the standard or the daylight
 * offset to a UTC time. Failures at any step give an empty string or plain UTC rather than an
 * exception. The shared Instance and its settable ZoneInfoPath are the only state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace IS2000Common
{
    /// <summary>
    /// POSIX TZ strings ("EST5EDT,M3.2.0,M11.1.0") for the Windows time zone names IS2000 stores,
    /// and local times computed from such strings. The POSIX string is the footer of the zone's
    /// tzdata file (/usr/share/zoneinfo).
    /// </summary>
    public sealed class ISTimeZone
    {
        private static readonly ISTimeZone _instance = new ISTimeZone();
        public static ISTimeZone Instance { get { return _instance; } }

        /// <summary>
        /// Directory searched for zone files; changing it affects all later lookups through the
        /// shared instance.
        /// </summary>
        public string ZoneInfoPath { get; set; } = "/usr/share/zoneinfo";

        /// <summary>
        /// Keys match case-insensitively; a name that is missing here is still tried directly, so a
        /// tzdata name like "America/Chicago" also works.
        /// </summary>
        private static readonly Dictionary<string, string> WindowsToIana = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            {"UTC-11","Etc/GMT+11"},{"Hawaiian Standard Time","Pacific/Honolulu"},{"Alaskan Standard Time","America/Anchorage"},
            {"Pacific Standard Time","America/Los_Angeles"},{"Mountain Standard Time","America/Denver"},{"Central Standard Time","America/Chicago"},
            {"Central Standard Time (Mexico)","America/Mexico_City"},{"SA Pacific Standard Time","America/Bogota"},{"Eastern Standard Time","America/New_York"},
            {"Venezuela Standard Time","America/Caracas"},{"Paraguay Standard Time","America/Asuncion"},{"Pacific SA Standard Time","America/Santiago"},
            {"Atlantic Standard Time","America/Halifax"},{"SA Western Standard Time","America/La_Paz"},{"Newfoundland Standard Time","America/St_Johns"},
            {"E. South America Standard Time","America/Sao_Paulo"},{"UTC-02","Etc/GMT+2"},{"Azores Standard Time","Atlantic/Azores"},
            {"Cape Verde Standard Time","Atlantic/Cape_Verde"},{"GMT Standard Time","Europe/London"},{"W. Europe Standard Time","Europe/Berlin"},
            {"Central European Standard Time","Europe/Warsaw"},{"GTB Standard Time","Europe/Bucharest"},{"Turkey Standard Time","Europe/Istanbul"},
            {"FLE Standard Time","Europe/Kiev"},{"Egypt Standard Time","Africa/Cairo"},{"Israel Standard Time","Asia/Jerusalem"},
            {"South Africa Standard Time","Africa/Johannesburg"},{"Middle East Standard Time","Asia/Beirut"},{"Syria Standard Time","Asia/Damascus"},
            {"Russian Standard Time","Europe/Moscow"},{"Arab Standard Time","Asia/Riyadh"},{"Arabic Standard Time","Asia/Baghdad"},
            {"Iran Standard Time","Asia/Tehran"},{"Arabian Standard Time","Asia/Dubai"},{"Afghanistan Standard Time","Asia/Kabul"},
            {"Pakistan Standard Time","Asia/Karachi"},{"West Asia Standard Time","Asia/Tashkent"},{"India Standard Time","Asia/Kolkata"},
            {"Nepal Standard Time","Asia/Kathmandu"},{"N. Central Asia Standard Time","Asia/Novosibirsk"},{"Myanmar Standard Time","Asia/Yangon"},
            {"SE Asia Standard Time","Asia/Bangkok"},{"China Standard Time","Asia/Shanghai"},{"W. Australia Standard Time","Australia/Perth"},
            {"Tokyo Standard Time","Asia/Tokyo"},{"Korea Standard Time","Asia/Seoul"},{"AUS Central Standard Time","Australia/Darwin"},
            {"Cen. Australia Standard Time","Australia/Adelaide"},{"AUS Eastern Standard Time","Australia/Sydney"},
            {"Central Pacific Standard Time","Pacific/Guadalcanal"},{"New Zealand Standard Time","Pacific/Auckland"},{"Fiji Standard Time","Pacific/Fiji"},
            {"Russia Time Zone 11","Asia/Kamchatka"},{"UTC+12","Etc/GMT-12"},{"Samoa Standard Time","Pacific/Apia"},
            {"Tonga Standard Time","Pacific/Tongatapu"},{"US Mountain Standard Time","America/Phoenix"},{"UTC","Etc/UTC"}
        };

        /// <summary>
        /// The POSIX TZ string of a Windows (or tzdata) zone name; empty when the zone is null or unknown.
        /// </summary>
        public string GetPOSIXString(string timeZone)
        {
            try
            {
                if (string.IsNullOrEmpty(timeZone)) return string.Empty;
                string iana;
                // A name missing from the map is used as a path under ZoneInfoPath.
                if (!WindowsToIana.TryGetValue(timeZone, out iana)) iana = timeZone;
                string file = Path.Combine(ZoneInfoPath, iana);
                if (!File.Exists(file)) return string.Empty;
                // TZif version 2+ files end with "\n<POSIX TZ string>\n".
                byte[] data = File.ReadAllBytes(file);
                int end = data.Length - 1;
                // A file of fewer than two bytes, or one that does not end in a newline, has no
                // footer to read.
                if (end < 1 || data[end] != (byte)'\n') return string.Empty;
                // Scans back from the byte before the final newline to the previous newline; the
                // text between them is the TZ string, and an empty footer gives an empty string.
                int start = end - 1;
                while (start >= 0 && data[start] != (byte)'\n') start--;
                return Encoding.ASCII.GetString(data, start + 1, end - start - 1);
            }
            catch (Exception ex)
            {
                // Read and decode errors are logged and reported as an empty string, which ToLocal
                // treats as UTC.
                Logger.Instance.LogException(Enums.ISLoggingLevel.ERROR, ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// The local time, as "MMM dd, yyyy  HH:mm:ss", for a UTC time under a POSIX TZ string;
        /// daylight saving applies only when dst is set. An empty or bad string gives UTC.
        /// </summary>
        public string UtcToLocalPosix(string posix, DateTime utc, bool dst)
        {
            return ToLocal(posix, utc, dst).ToString("MMM dd, yyyy  HH:mm:ss");
        }

        /// <summary>
        /// The current local time in a Windows zone, daylight saving applied only when adjustDST is set.
        /// </summary>
        public DateTime GetDateTimeNow(string timeZone, bool adjustDST)
        {
            return ToLocal(GetPOSIXString(timeZone), DateTime.UtcNow, adjustDST);
        }

        private DateTime ToLocal(string posix, DateTime utc, bool dst)
        {
            Rule r = Rule.Parse(posix);
            if (r == null) return utc;
            // Daylight time is used only when the caller asks for it and the rule both has DST and
            // covers this instant; otherwise the standard offset applies.
            int offset = (dst && r.HasDst && r.InDst(utc)) ? r.DstOffset : r.StdOffset;
            // The result is marked Unspecified because it is a wall-clock time, neither UTC nor
            // the machine's local time.
            return DateTime.SpecifyKind(utc.AddSeconds(offset), DateTimeKind.Unspecified);
        }

        /// <summary>
        /// A parsed POSIX TZ string. Offsets are seconds east of UTC.
        /// </summary>
        private sealed class Rule
        {
            /// <summary>
            /// Seconds east of UTC, the negation of the POSIX value: "EST5" stores -18000.
            /// </summary>
            public int StdOffset, DstOffset;
            public bool HasDst;
            private string _start, _end;
            /// <summary>
            /// Transition times default to 02:00 local, as 7200 seconds, when a rule has no
            /// "/time".
            /// </summary>
            private int _startTime = 7200, _endTime = 7200;

            public static Rule Parse(string s)
            {
                if (string.IsNullOrEmpty(s)) return null;
                try
                {
                    int i = 0;
                    Rule r = new Rule();
                    if (!SkipName(s, ref i)) return null;
                    // ReadTime returns POSIX offsets, which count west of UTC, so they are
                    // negated: "5" gives 18000 and StdOffset -18000.
                    r.StdOffset = -ReadTime(s, ref i);
                    // A string with only a standard part, such as "UTC0", has no DST.
                    if (i >= s.Length) return r;
                    if (!SkipName(s, ref i)) return null;
                    r.HasDst = true;
                    // Without an explicit DST offset, daylight time is one hour ahead of standard.
                    r.DstOffset = r.StdOffset + 3600;
                    if (i < s.Length && s[i] != ',') r.DstOffset = -ReadTime(s, ref i);
                    // A DST name with no transition rules falls back to the second Sunday of March
                    // to the first Sunday of November.
                    if (i >= s.Length || s[i] != ',') { r._start = "M3.2.0"; r._end = "M11.1.0"; return r; }
                    string[] parts = s.Substring(i + 1).Split(',');
                    // A string with only one rule after the comma makes parts[1] throw, which the
                    // catch turns into null.
                    ReadRule(parts[0], out r._start, ref r._startTime);
                    ReadRule(parts[1], out r._end, ref r._endTime);
                    return r;
                }
                catch
                {
                    return null;
                }
            }

            private static bool SkipName(string s, ref int i)
            {
                int from = i;
                if (i < s.Length && s[i] == '<')
                {
                    // An angle-bracket name runs to the closing '>'; with none, IndexOf gives -1,
                    // i becomes 0 and the name is rejected.
                    i = s.IndexOf('>', i) + 1;
                    return i > 0;
                }
                while (i < s.Length && char.IsLetter(s[i])) i++;
                // Unbracketed names must be at least three letters.
                return i - from >= 3;
            }

            // [+-]hh[:mm[:ss]] in seconds
            private static int ReadTime(string s, ref int i)
            {
                int sign = 1;
                if (s[i] == '+' || s[i] == '-') { sign = s[i] == '-' ? -1 : 1; i++; }
                // Each colon moves to the next smaller unit: "-5:30" gives 5*3600 + 30*60 = 19800,
                // negated to -19800; ss is the last field.
                int total = 0, unit = 3600;
                while (true)
                {
                    int from = i;
                    while (i < s.Length && char.IsDigit(s[i])) i++;
                    // int.Parse throws on an empty digit run, which Parse catches and turns into
                    // null.
                    total += int.Parse(s.Substring(from, i - from)) * unit;
                    if (i < s.Length && s[i] == ':' && unit > 1) { i++; unit /= 60; } else break;
                }
                return sign * total;
            }

            private static void ReadRule(string part, out string date, ref int time)
            {
                int slash = part.IndexOf('/');
                date = slash < 0 ? part : part.Substring(0, slash);
                // An optional "/time" replaces the default transition time in the ref field.
                if (slash >= 0) { int j = slash + 1; time = ReadTime(part, ref j); }
            }

            private static DateTime Day(string rule, int year)
            {
                if (rule[0] == 'M')
                {
                    string[] f = rule.Substring(1).Split('.');
                    int month = int.Parse(f[0]), week = int.Parse(f[1]), dow = int.Parse(f[2]);
                    DateTime first = new DateTime(year, month, 1);
                    // Finds the first given weekday of the month and then adds whole weeks: if the
                    // 1st is a Friday (5), M3.2.0 gives 1 + (0-5+7)%7 + 7 = 10, the 10th.
                    int day = 1 + (dow - (int)first.DayOfWeek + 7) % 7 + (week - 1) * 7;
                    while (day > DateTime.DaysInMonth(year, month)) day -= 7;
                    return new DateTime(year, month, day);
                }
                if (rule[0] == 'J')
                {
                    int n = int.Parse(rule.Substring(1));
                    // Jn counts 1 to 365 and never counts Feb 29, so in a leap year days from
                    // March on shift by one: J60 is March 1 either way.
                    if (DateTime.IsLeapYear(year) && n >= 60) n++;
                    return new DateTime(year, 1, 1).AddDays(n - 1);
                }
                // A bare number is a zero-based day of the year, with Feb 29 counted in leap
                // years.
                return new DateTime(year, 1, 1).AddDays(int.Parse(rule));
            }

            public bool InDst(DateTime utc)
            {
                // The start is given in local standard time, the end in local daylight time.
                DateTime start = Day(_start, utc.Year).AddSeconds(_startTime - StdOffset);
                // The end is converted with the daylight offset: for EDT, 7200 - (-14400) gives
                // 06:00 UTC.
                DateTime end = Day(_end, utc.Year).AddSeconds(_endTime - DstOffset);
                // When start falls after end in the year, as in the southern hemisphere, DST spans
                // the new year, so the test becomes "after start or before end".
                return start < end ? (utc >= start && utc < end) : (utc >= start || utc < end);
            }
        }
    }
}
