/*
 * Describes a card's bit layout, meaning its total length and the widths and offsets of the
 * facility code, card number, parity and issue code, and can build one from a line of sixteen
 * space-separated fields.
 */
using System;

namespace UCommon.AccessControl
{
    public class CardFormat
    {
        /// <summary>
        /// Parse never sets ID, so a parsed format keeps -1.
        /// </summary>
        public int ID { get; set; } = -1;
        public int FacilityCode { get; set; }
        public int NumBits { get; set; }
        public int FacilityCodeBits { get; set; }
        public int CardNumberBits { get; set; }
        public int EvenParityBits { get; set; }
        public int OddParityBits { get; set; }
        public int IssueCodebits { get; set; }
        public int CardNumberOffset { get; set; }
        public int EvenParityOffset { get; set; }
        public int OddParityOffset { get; set; }
        public int IssueCodeOffset { get; set; }
        public int FacilityCodeOffset { get; set; }
        public bool HasSentinelBit { get; set; }
        public string Name { get; set; } = string.Empty;
        public bool IsDefault { get; set; }

        /// <summary>
        /// Only tokens 1, 5 and 10 to 15 are read. The other eight are ignored, and the parity
        /// fields, sentinel flag, name and default flag keep their defaults.
        /// </summary>
        public static CardFormat Parse(string s)
        {
            CardFormat f = null;
            // Splitting on single spaces turns a double space into an empty token, which changes
            // the count or makes int.Parse fail. A null s throws here, outside the try block.
            string[] values = s.Split(' ');
            // Any token count other than exactly 16 returns null without parsing.
            if (values.Length == 16)
            {
                // If a field fails int.Parse, the error is swallowed and null is returned.
                try
                {
                    f = new CardFormat();
                    f.FacilityCode = int.Parse(values[1]);
                    f.NumBits = int.Parse(values[5]);
                    f.FacilityCodeBits = int.Parse(values[10]);
                    f.FacilityCodeOffset = int.Parse(values[11]);
                    f.CardNumberBits = int.Parse(values[12]);
                    f.CardNumberOffset = int.Parse(values[13]);
                    f.IssueCodebits = int.Parse(values[14]);
                    f.IssueCodeOffset = int.Parse(values[15]);
                }
                catch (Exception) { f = null; }
            }
            // The result is null when the count is wrong or any field fails to parse, never a
            // partly filled object, because the catch resets f.
            return f;
        }
    }
}
