/*
 * Holds the layout of a card bit format: the total bit count plus a width and an offset for the
 * facility code, card number, issue code and even and odd parity fields, together with a facility
 * code value and a name.
 */
using System;

namespace IS2000Common
{
    public class ISCardFormat
    {
        public ushort _id;
        public ushort ID
        {
            get { return _id; }
            set { _id = value; }
        }
        public ushort FacilityCode { get; set; }
        public ushort NumBits { get; set; }
        public ushort FacilityCodeBits { get; set; }
        public ushort CardNumberBits { get; set; }
        public ushort EvenParityBits { get; set; }
        public ushort OddParityBits { get; set; }
        public ushort IssueCodebits { get; set; }
        public ushort CardNumberOffset { get; set; }
        public ushort EvenParityOffset { get; set; }
        public ushort OddParityOffset { get; set; }
        public ushort IssueCodeOffset { get; set; }
        public ushort FacilityCodeOffset { get; set; }
        public string Name { get; set; }

        public ISCardFormat()
        {
            // Name starts as an empty string rather than null, while every numeric field starts at
            // zero.
            this.Name = String.Empty;
        }
    }
}
