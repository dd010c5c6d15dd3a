/*
 * Converts between text forms of numbers (hex, binary, decimal) and byte arrays, between Unix
 * epoch numbers and DateTime values, and between Windows, IANA and POSIX time-zone identifiers and
 * a numeric zone index. All methods are static and keep no state. Some build on others:
 * BinaryToDecimalString goes through BinaryToHexString and HexToDecimalString, and USecurity
 * decodes its hex with HexStringToByteArray. GMTOffsetFieldToTimezone and TimezoneToGMTOffsetField
 * are inverse tables over indexes 0 to 56 and must change together. The identifier conversions
 * catch exceptions and return an empty string or null instead.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using TimeZoneConverter;
using TimeZoneConverter.Posix;


namespace UCommon
{
    public static class UConverter
    {
        /// <summary>
        /// An odd length gets a leading zero, so "ABC" becomes "0ABC" and gives {0x0A, 0xBC};
        /// whitespace or dashes make byte.Parse throw, unlike HexStringToByteArray, which strips
        /// them.
        /// </summary>
        public static byte[] HexToByteArray(string hex)
        {
            if (hex.Length % 2 != 0)
            {
                hex = "0" + hex;
            }

            // Shifting right by one halves the digit count: two hex digits per byte.
            var arr = new byte[hex.Length >> 1];

            for (int i = 0; i < arr.Length; i++)
            {
                // Takes digits 2i and 2i+1, the high digit first.
                var h = hex.Substring(i * 2, 2);
                arr[i] = byte.Parse(h, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            }
            return arr;
        }

        /// <summary>
        /// Reads a string of '0' and '1' characters as an unsigned number, left-padded to whole
        /// bytes, and emits two uppercase hex digits per byte; "101" becomes "00000101" and then
        /// "05", an empty string gives "", and any other character makes Convert.ToByte throw.
        /// </summary>
        public static string BinaryToHexString(string binary)
        {
            var result = new StringBuilder(binary.Length / 8 + 1);

            int mod4Len = binary.Length % 8;
            if (mod4Len != 0)
            {
                // pad to length multiple of 8
                binary = binary.PadLeft(((binary.Length / 8) + 1) * 8, '0');
            }

            for (int i = 0; i < binary.Length; i += 8)
            {
                String eightBits = binary.Substring(i, 8);
                // Convert.ToByte with base 2 reads the eight characters as one byte, and X2
                // formats it as two uppercase digits with a leading zero.
                result.AppendFormat("{0:X2}", Convert.ToByte(eightBits, 2));
            }

            return result.ToString();
        }

        public static string BinaryToDecimalString(string binary)
        {
            // Example: "1111" gives "0F" and then "15".
            var hex = BinaryToHexString(binary);
            return HexToDecimalString(hex);
        }

        /// <summary>
        /// Each hex digit becomes exactly four bits with leading zeros kept, so "A3" gives
        /// "10100011" and "0F" gives "00001111"; a non-hex character makes Convert.ToInt32 throw.
        /// </summary>
        public static string HexToBinaryString(string hex)
        {
            return string.Join(string.Empty,
               hex.Select(
                  c => Convert.ToString(Convert.ToInt32(c.ToString(), 16), 2).PadLeft(4, '0')
               ));
        }

        public static string HexToDecimalString(string hex)
        {
            // The leading "0" stops BigInteger from reading a high first digit as a sign: "FF"
            // alone would parse as -1, while "0FF" gives "255"; an empty input becomes "0" and
            // gives "0".
            return BigInteger.Parse("0" + hex, System.Globalization.NumberStyles.HexNumber).ToString();
        }

        public static string ByteArrayToBinaryString(byte[] bytes)
        {
            // Every byte gives eight bits, most significant first, so {5, 255} becomes
            // "0000010111111111".
            return String.Concat(bytes.Select(x => Convert.ToString(x, 2).PadLeft(8, '0')).ToArray());
        }

        /// <summary>
        /// Turn a byte array into a Hex string.
        /// </summary>
        public static string ByteArrayToHexString(byte[] bytes)
        {
            // Two output characters per byte: the high nibble goes first, then the low nibble.
            char[] c = new char[bytes.Length * 2];
            int b;
            for (int i = 0; i < bytes.Length; i++)
            {
                b = bytes[i] >> 4;
                // Branch-free digit choice: for b 0 to 9, (b - 10) >> 31 is -1, the AND gives -7,
                // and 55 + b - 7 = 48 + b is '0' to '9'; for b 10 to 15 the shift gives 0, and 55
                // + b is 'A' to 'F'. 0x3C therefore becomes "3C", always uppercase.
                c[i * 2] = (char)(55 + b + (((b - 10) >> 31) & -7));
                b = bytes[i] & 0xF;
                c[i * 2 + 1] = (char)(55 + b + (((b - 10) >> 31) & -7));
            }
            return new string(c);
        }

        /// <summary>
        /// Convert a string of hex characters into a byte array.
        /// </summary>
        public static byte[] HexStringToByteArray(string s)
        {
            // Takes hex text in any case, with spaces, line breaks or dashes between digits; "1-2
            // 3" is stripped to "123", padded to "0123" and gives {0x01, 0x23}.
            byte[] buffer = null;

            // remove any whitespace and dashes
            s = Regex.Replace(s, @"[\s-]", "");

            // pad the string to an even length if necessary
            if (s.Length % 2 == 1)
                s = "0" + s;

            buffer = new byte[s.Length >> 1];
            // i << 1 is 2i: the first digit of each pair is shifted into the high nibble and the
            // second is added as the low nibble.
            for (int i = 0; i < s.Length >> 1; i++)
                buffer[i] = (byte)((GetHexVal(s[i << 1]) << 4) + (GetHexVal(s[(i << 1) + 1])));

            return buffer;
        }

        /// <summary>
        /// Convert a char hex digit into a value.
        /// </summary>
        public static int GetHexVal(char hex)
        {
            int val = (int)hex;
            // Subtracts 48 for '0' to '9' (codes 48 to 57), 55 for 'A' to 'F' (65 to 70) and 87
            // for 'a' to 'f' (97 to 102); 'b' is 98 - 87 = 11. Other characters are not checked
            // and give values outside 0 to 15.
            return val - (val < 58 ? 48 : (val < 97 ? 55 : 87));
        }

        /// <summary>
        /// Converts DateTime to LinuxTime.
        /// </summary>
        public static Double DatetimeToLinuxTime(DateTime dt)
        {
            // ToUniversalTime treats an Unspecified value as local time and leaves a Utc value
            // alone; the result is fractional seconds since the Unix epoch and is negative for
            // earlier times.
            return dt.ToUniversalTime().Subtract(new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds;
        }

        /// <summary>
        /// Converts DateTime to Epoch Time.
        /// </summary>
        public static Double DateTimeToEpochTime(DateTime dt)
        {
            // Same computation as DatetimeToLinuxTime, under the other name.
            return DatetimeToLinuxTime(dt);
        }

        /// <summary>
        /// Converts Linux Time to DateTime.
        /// </summary>
        public static DateTime LinuxTimeToLocalTime(Double linuxTime, Boolean isSeconds)
        {
            var result = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

            // isSeconds chooses the unit, so 90 gives 90 seconds after the epoch if true and 90
            // milliseconds if false.
            result = isSeconds ? result.AddSeconds(linuxTime) : result.AddMilliseconds(linuxTime);
            // The UTC result is shifted into this machine's zone and returned with Kind Local.
            return result.ToLocalTime();
        }

        /// <summary>
        /// Converts Epoch Time to Panel Time.
        /// </summary>
        /// <param name="linuxTime"></param>
        /// <param name="isSeconds"></param>
        /// <returns></returns>
        public static DateTime EpocTimeToPanelTime(Double linuxTime, Boolean isSeconds)
        {
            // Kind Unspecified and no zone shift: the number is read as the panel's own wall-clock
            // time, so 3600 seconds gives 01:00 on the epoch day with no offset applied.
            var result = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Unspecified);

            result = isSeconds ? result.AddSeconds(linuxTime) : result.AddMilliseconds(linuxTime);
            return result;
        }

        /// <summary>
        /// Converts Linux Time to Specific Timezone DateTime.
        /// </summary>
        public static DateTime LinuxTimeToSpecificTimezone(Double linuxTime, Boolean isSeconds, TimeZoneInfo tzi)
        {
            var result = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            result = isSeconds ? result.AddSeconds(linuxTime) : result.AddMilliseconds(linuxTime);

            // A null zone falls back to this machine's local time instead of throwing.
            if (tzi != null)
            {
                // result has Kind Utc, which ConvertTimeFromUtc accepts.
                return TimeZoneInfo.ConvertTimeFromUtc(result, tzi); // Panel time
            }
            else
            {
                return result.ToLocalTime(); // Client local time
            }
        }

        /// <summary>
        /// Converts the current system DateTime to panel DateTime.
        /// </summary>
        public static DateTime CurrentTimeToTimezone(TimeZoneInfo tzi)
        {
            // DateTime.Now is local, so this shifts the local clock into tzi; a null tzi throws
            // ArgumentNullException.
            return TimeZoneInfo.ConvertTime(DateTime.Now, tzi);
        }

        /// <summary>
        /// Converts the panel DateTime to System DateTime.
        /// </summary>
        public static DateTime SpecificTimezoneToUTC(DateTime start, TimeZoneInfo tzi)
        {
            // Throws ArgumentException if start has Kind Local and tzi is not the local zone, if
            // start is Utc and tzi is not UTC, or if start falls in the zone's skipped
            // daylight-saving hour.
            return TimeZoneInfo.ConvertTimeToUtc(start, tzi);
        }

        public static string WindowsTimezoneToPosix(string timezoneName)
        {
            var tzName = string.Empty;

            try
            {
                // Gives a POSIX TZ rule string for a Windows zone id; an unknown id or any other
                // exception leaves the empty string.
                tzName = PosixTimeZone.FromWindowsTimeZoneId(timezoneName);
            }
            catch (Exception e)
            {
                // do nothing
            }
            return tzName;
        }

        public static string WindowsTimeZoneToIANA(string timezoneName)
        {
            var tzName = string.Empty;

            try
            {
                // Only an exception leaves the empty initial value; for an unmatched name the
                // result is whatever TryWindowsToIana writes to its out argument.
                TZConvert.TryWindowsToIana(timezoneName, out tzName);
            }
            catch (Exception e)
            {
                // do nothing
            }
            return tzName;
        }

        public static TimeZoneInfo IANAToWindowsTimeZone(string timezoneName)
        {
            TimeZoneInfo tzi = null;
            var tzName = string.Empty;

            try
            {
                TZConvert.TryIanaToWindows(timezoneName, out tzName);
                // IsNullOrEmpty covers both a failed Try call and an empty name, so tzi stays null
                // when there is no mapping.
                if (!String.IsNullOrEmpty(tzName))
                {
                    tzi = TZConvert.GetTimeZoneInfo(tzName);
                }
            }
            catch (Exception e)
            {
                // do nothing
            }

            return tzi;
        }

        /// <summary>
        /// Maps the timezone offsetfield to TimeZoneInfo object.
        /// </summary>
        public static TimeZoneInfo GMTOffsetFieldToTimezone(int index)
        {
            // Index 0 to 56 selects a Windows zone id and must match TimezoneToGMTOffsetField; any
            // other index leaves null. GetTimeZoneInfo may throw if an id cannot be resolved, and
            // nothing here catches it.
            TimeZoneInfo tzi = null;

            switch (index)
            {
                case 0:
                    // "UTC-11" is a Windows id for a fixed offset with no daylight saving, like
                    // "UTC-02" and "UTC+12" further down.
                    tzi = TZConvert.GetTimeZoneInfo("UTC-11");
                    break;
                case 1:
                    tzi = TZConvert.GetTimeZoneInfo("Hawaiian Standard Time");
                    break;
                case 2:
                    tzi = TZConvert.GetTimeZoneInfo("Alaskan Standard Time");
                    break;
                case 3:
                    tzi = TZConvert.GetTimeZoneInfo("Pacific Standard Time");
                    break;
                case 4:
                    tzi = TZConvert.GetTimeZoneInfo("Mountain Standard Time");
                    break;
                case 5:
                    tzi = TZConvert.GetTimeZoneInfo("Central Standard Time");
                    break;
                case 6:
                    // A separate Windows id from index 5; the reverse table matches whole strings,
                    // so the two stay distinct.
                    tzi = TZConvert.GetTimeZoneInfo("Central Standard Time (Mexico)");
                    break;
                case 7:
                    tzi = TZConvert.GetTimeZoneInfo("SA Pacific Standard Time");
                    break;
                case 8:
                    tzi = TZConvert.GetTimeZoneInfo("Eastern Standard Time");
                    break;
                case 9:
                    tzi = TZConvert.GetTimeZoneInfo("Venezuela Standard Time");
                    break;
                case 10:
                    tzi = TZConvert.GetTimeZoneInfo("Paraguay Standard Time");
                    break;
                case 11:
                    tzi = TZConvert.GetTimeZoneInfo("Pacific SA Standard Time");
                    break;
                case 12:
                    tzi = TZConvert.GetTimeZoneInfo("Atlantic Standard Time");
                    break;
                case 13:
                    tzi = TZConvert.GetTimeZoneInfo("SA Western Standard Time");
                    break;
                case 14:
                    tzi = TZConvert.GetTimeZoneInfo("Newfoundland Standard Time");
                    break;
                case 15:
                    tzi = TZConvert.GetTimeZoneInfo("E. South America Standard Time");
                    break;
                case 16:
                    tzi = TZConvert.GetTimeZoneInfo("UTC-02");
                    break;
                case 17:
                    tzi = TZConvert.GetTimeZoneInfo("Azores Standard Time");
                    break;
                case 18:
                    tzi = TZConvert.GetTimeZoneInfo("Cape Verde Standard Time");
                    break;
                case 19:
                    // "GMT Standard Time" is the Windows id for the United Kingdom zone, which
                    // keeps summer time, not a fixed UTC offset.
                    tzi = TZConvert.GetTimeZoneInfo("GMT Standard Time");
                    break;
                case 20:
                    tzi = TZConvert.GetTimeZoneInfo("W. Europe Standard Time");
                    break;
                case 21:
                    tzi = TZConvert.GetTimeZoneInfo("Central European Standard Time");
                    break;
                case 22:
                    tzi = TZConvert.GetTimeZoneInfo("GTB Standard Time");
                    break;
                case 23:
                    tzi = TZConvert.GetTimeZoneInfo("Turkey Standard Time");
                    break;
                case 24:
                    tzi = TZConvert.GetTimeZoneInfo("FLE Standard Time");
                    break;
                case 25:
                    tzi = TZConvert.GetTimeZoneInfo("Egypt Standard Time");
                    break;
                case 26:
                    tzi = TZConvert.GetTimeZoneInfo("Israel Standard Time");
                    break;
                case 27:
                    tzi = TZConvert.GetTimeZoneInfo("South Africa Standard Time");
                    break;
                case 28:
                    tzi = TZConvert.GetTimeZoneInfo("Middle East Standard Time");
                    break;
                case 29:
                    tzi = TZConvert.GetTimeZoneInfo("Syria Standard Time");
                    break;
                case 30:
                    tzi = TZConvert.GetTimeZoneInfo("Russian Standard Time");
                    break;
                case 31:
                    tzi = TZConvert.GetTimeZoneInfo("Arab Standard Time");
                    break;
                case 32:
                    tzi = TZConvert.GetTimeZoneInfo("Arabic Standard Time");
                    break;
                case 33:
                    tzi = TZConvert.GetTimeZoneInfo("Iran Standard Time");
                    break;
                case 34:
                    tzi = TZConvert.GetTimeZoneInfo("Arabian Standard Time");
                    break;
                case 35:
                    tzi = TZConvert.GetTimeZoneInfo("Afghanistan Standard Time");
                    break;
                case 36:
                    tzi = TZConvert.GetTimeZoneInfo("Pakistan Standard Time");
                    break;
                case 37:
                    tzi = TZConvert.GetTimeZoneInfo("West Asia Standard Time");
                    break;
                case 38:
                    tzi = TZConvert.GetTimeZoneInfo("India Standard Time");
                    break;
                case 39:
                    tzi = TZConvert.GetTimeZoneInfo("Nepal Standard Time");
                    break;
                case 40:
                    tzi = TZConvert.GetTimeZoneInfo("N. Central Asia Standard Time");
                    break;
                case 41:
                    tzi = TZConvert.GetTimeZoneInfo("Myanmar Standard Time");
                    break;
                case 42:
                    tzi = TZConvert.GetTimeZoneInfo("SE Asia Standard Time");
                    break;
                case 43:
                    tzi = TZConvert.GetTimeZoneInfo("China Standard Time");
                    break;
                case 44:
                    tzi = TZConvert.GetTimeZoneInfo("W. Australia Standard Time");
                    break;
                case 45:
                    tzi = TZConvert.GetTimeZoneInfo("Tokyo Standard Time");
                    break;
                case 46:
                    tzi = TZConvert.GetTimeZoneInfo("Korea Standard Time");
                    break;
                case 47:
                    tzi = TZConvert.GetTimeZoneInfo("AUS Central Standard Time");
                    break;
                case 48:
                    tzi = TZConvert.GetTimeZoneInfo("Cen. Australia Standard Time");
                    break;
                case 49:
                    tzi = TZConvert.GetTimeZoneInfo("AUS Eastern Standard Time");
                    break;
                case 50:
                    tzi = TZConvert.GetTimeZoneInfo("Central Pacific Standard Time");
                    break;
                case 51:
                    tzi = TZConvert.GetTimeZoneInfo("New Zealand Standard Time");
                    break;
                case 52:
                    tzi = TZConvert.GetTimeZoneInfo("Fiji Standard Time");
                    break;
                case 53:
                    // "Russia Time Zone 11" is a Windows id spelled without "Standard Time"; the
                    // reverse table must use the same text.
                    tzi = TZConvert.GetTimeZoneInfo("Russia Time Zone 11");
                    break;
                case 54:
                    tzi = TZConvert.GetTimeZoneInfo("UTC+12");
                    break;
                case 55:
                    tzi = TZConvert.GetTimeZoneInfo("Samoa Standard Time");
                    break;
                case 56:
                    tzi = TZConvert.GetTimeZoneInfo("Tonga Standard Time");
                    break;
            }

            return tzi;
        }


        /// <summary>
        /// Maps the panel TimeZoneInfo object to GMT offset field.
        /// </summary>
        public static int TimezoneToGMTOffsetField(string tzi)
        {
            int offset = 0;
            // The match is exact and case-sensitive, so "pacific standard time", any unlisted id
            // or null fall through and return 0, the same as "UTC-11"; callers cannot tell an
            // unknown zone from index 0.
            switch (tzi)
            {
                // Each case gives the index that GMTOffsetFieldToTimezone maps back to the same
                // id.
                case "UTC-11":
                    offset = 0;
                    break;
                case "Hawaiian Standard Time":
                    offset = 1;
                    break;
                case "Alaskan Standard Time":
                    offset = 2;
                    break;
                case "Pacific Standard Time":
                    offset = 3;
                    break;
                case "Mountain Standard Time":
                    offset = 4;
                    break;
                case "Central Standard Time":
                    offset = 5;
                    break;
                case "Central Standard Time (Mexico)":
                    offset = 6;
                    break;
                case "SA Pacific Standard Time":
                    offset = 7;
                    break;
                case "Eastern Standard Time":
                    offset = 8;
                    break;
                case "Venezuela Standard Time":
                    offset = 9;
                    break;
                case "Paraguay Standard Time":
                    offset = 10;
                    break;
                case "Pacific SA Standard Time":
                    offset = 11;
                    break;
                case "Atlantic Standard Time":
                    offset = 12;
                    break;
                case "SA Western Standard Time":
                    offset = 13;
                    break;
                case "Newfoundland Standard Time":
                    offset = 14;
                    break;
                case "E. South America Standard Time":
                    offset = 15;
                    break;
                case "UTC-02":
                    offset = 16;
                    break;
                case "Azores Standard Time":
                    offset = 17;
                    break;
                case "Cape Verde Standard Time":
                    offset = 18;
                    break;
                case "GMT Standard Time":
                    offset = 19;
                    break;
                case "W. Europe Standard Time":
                    offset = 20;
                    break;
                case "Central European Standard Time":
                    offset = 21;
                    break;
                case "GTB Standard Time":
                    offset = 22;
                    break;
                case "Turkey Standard Time":
                    offset = 23;
                    break;
                case "FLE Standard Time":
                    offset = 24;
                    break;
                case "Egypt Standard Time":
                    offset = 25;
                    break;
                case "Israel Standard Time":
                    offset = 26;
                    break;
                case "South Africa Standard Time":
                    offset = 27;
                    break;
                case "Middle East Standard Time":
                    offset = 28;
                    break;
                case "Syria Standard Time":
                    offset = 29;
                    break;
                case "Russian Standard Time":
                    offset = 30;
                    break;
                case "Arab Standard Time":
                    offset = 31;
                    break;
                case "Arabic Standard Time":
                    offset = 32;
                    break;
                case "Iran Standard Time":
                    offset = 33;
                    break;
                case "Arabian Standard Time":
                    offset = 34;
                    break;
                case "Afghanistan Standard Time":
                    offset = 35;
                    break;
                case "Pakistan Standard Time":
                    offset = 36;
                    break;
                case "West Asia Standard Time":
                    offset = 37;
                    break;
                case "India Standard Time":
                    offset = 38;
                    break;
                case "Nepal Standard Time":
                    offset = 39;
                    break;
                case "N. Central Asia Standard Time":
                    offset = 40;
                    break;
                case "Myanmar Standard Time":
                    offset = 41;
                    break;
                case "SE Asia Standard Time":
                    offset = 42;
                    break;
                case "China Standard Time":
                    offset = 43;
                    break;
                case "W. Australia Standard Time":
                    offset = 44;
                    break;
                case "Tokyo Standard Time":
                    offset = 45;
                    break;
                case "Korea Standard Time":
                    offset = 46;
                    break;
                case "AUS Central Standard Time":
                    offset = 47;
                    break;
                case "Cen. Australia Standard Time":
                    offset = 48;
                    break;
                case "AUS Eastern Standard Time":
                    offset = 49;
                    break;
                case "Central Pacific Standard Time":
                    offset = 50;
                    break;
                case "New Zealand Standard Time":
                    offset = 51;
                    break;
                case "Fiji Standard Time":
                    offset = 52;
                    break;
                case "Russia Time Zone 11":
                    offset = 53;
                    break;
                case "UTC+12":
                    offset = 54;
                    break;
                case "Samoa Standard Time":
                    offset = 55;
                    break;
                case "Tonga Standard Time":
                    offset = 56;
                    break;
            }

            // Zero is both the default and the index for "UTC-11".
            return offset;
        }
    }
}
