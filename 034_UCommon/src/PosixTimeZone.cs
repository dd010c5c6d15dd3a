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
            return result + "," + Transition(rule.DaylightTransitionStart, rule.DateStart.Year) + "," + Transition(rule.DaylightTransitionEnd, rule.DateStart.Year);
        }

        private static string Abbreviation(string name, string fallback)
        {
            if (name.Length >= 3 && name.All(char.IsLetter))
                return name;
            var letters = new string(name.Split(' ').Where(w => w.Length > 0 && char.IsLetter(w[0])).Select(w => char.ToUpperInvariant(w[0])).ToArray());
            return letters.Length >= 3 ? "<" + letters + ">" : fallback;
        }

        private static string Offset(TimeSpan offset)
        {
            var s = (offset < TimeSpan.Zero ? "-" : "") + Math.Abs(offset.Hours);
            return offset.Minutes != 0 ? s + ":" + Math.Abs(offset.Minutes).ToString("00") : s;
        }

        private static string Transition(TimeZoneInfo.TransitionTime t, int year)
        {
            var at = TimeSpan.FromMinutes(Math.Round(t.TimeOfDay.TimeOfDay.TotalMinutes));
            var time = at == TimeSpan.FromHours(2) ? "" : "/" + (int)at.TotalHours + (at.Minutes != 0 ? ":" + at.Minutes.ToString("00") : "");
            if (!t.IsFixedDateRule)
                return $"M{t.Month}.{t.Week}.{(int)t.DayOfWeek}{time}";
            // A rule of one year's dates (as Mono gives them) becomes the weekday rule it follows.
            var date = new DateTime(year, t.Month, t.Day);
            var week = t.Day + 7 > DateTime.DaysInMonth(year, t.Month) ? 5 : (t.Day - 1) / 7 + 1;
            return $"M{t.Month}.{week}.{(int)date.DayOfWeek}{time}";
        }
    }
}
