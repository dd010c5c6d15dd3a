// Stands in for the TimeZoneConverter.Posix package, which no registry serves: only the one member
// UConverter calls. Builds the POSIX TZ string (e.g. "PST8PDT,M3.2.0,M11.1.0") from the zone's
// current adjustment rule, found through the served TimeZoneConverter.
using System;
using System.Linq;

namespace TimeZoneConverter.Posix
{
    public static class PosixTimeZone
    {
        public static string FromWindowsTimeZoneId(string windowsTimeZoneId)
        {
            var tz = TZConvert.GetTimeZoneInfo(windowsTimeZoneId);
            var rule = tz.GetAdjustmentRules().LastOrDefault(r => r.DateStart <= DateTime.Today && r.DaylightDelta != TimeSpan.Zero);
            var std = Abbreviation(tz.StandardName, "STD");
            var result = std + Offset(-tz.BaseUtcOffset);
            if (rule == null || !tz.SupportsDaylightSavingTime)
                return result;
            result += Abbreviation(tz.DaylightName, "DST");
            if (rule.DaylightDelta != TimeSpan.FromHours(1))
                result += Offset(-(tz.BaseUtcOffset + rule.DaylightDelta));
            return result + "," + Transition(rule.DaylightTransitionStart) + "," + Transition(rule.DaylightTransitionEnd);
        }

        private static string Abbreviation(string name, string fallback)
        {
            var letters = new string(name.Split(' ').Where(w => w.Length > 0 && char.IsLetter(w[0])).Select(w => char.ToUpperInvariant(w[0])).ToArray());
            return letters.Length >= 3 ? "<" + letters + ">" : fallback;
        }

        private static string Offset(TimeSpan offset)
        {
            var s = (offset < TimeSpan.Zero ? "-" : "") + Math.Abs(offset.Hours);
            return offset.Minutes != 0 ? s + ":" + Math.Abs(offset.Minutes).ToString("00") : s;
        }

        private static string Transition(TimeZoneInfo.TransitionTime t)
        {
            var time = t.TimeOfDay.TimeOfDay == TimeSpan.FromHours(2) ? "" : "/" + (int)t.TimeOfDay.TimeOfDay.TotalHours + (t.TimeOfDay.Minute != 0 ? ":" + t.TimeOfDay.Minute.ToString("00") : "");
            if (t.IsFixedDateRule)
                return "J" + new DateTime(2001, t.Month, t.Day).DayOfYear + time;
            return $"M{t.Month}.{t.Week}.{(int)t.DayOfWeek}{time}";
        }
    }
}
