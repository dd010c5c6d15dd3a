/*
 * Converts numbers held as strings between hex, binary and decimal forms, for values of any
 * length. Binary input is left-padded to whole bytes and turned into two hex digits per byte.
 * Decimal output goes through BigInteger, so values wider than 64 bits keep every digit.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Numerics;
using System.Text;

namespace IS2000Common
{
    public static class ISConverter
    {
        public static byte[] HexToByteArray(string hex)
        {
            // An odd length gets a leading zero so every byte has two digits: "ABC" becomes "0ABC"
            // and yields 0x0A, 0xBC.
            if (hex.Length % 2 != 0)
            {
                hex = "0" + hex;
            }
            byte[] outputArray = new byte[(hex.Length) / 2];
            for (int i = 0; i < outputArray.Length; i++)
            {
                string temp = hex.Substring(i * 2, 2);
                outputArray[i] = byte.Parse(temp, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            }
            return outputArray;
        }

        public static string BinaryToHexString(string binary)
        {
            StringBuilder _builder = new StringBuilder(binary.Length / 8 + 1);

            // Rounds the length up to a multiple of 8; for example, 26 bits becomes 32, with six
            // zeros added on the left.
            int _padlength = binary.Length % 8 == 0 ? binary.Length : binary.Length + (8 - (binary.Length % 8));

            if (_padlength != binary.Length)
                binary = binary.PadLeft(_padlength, '0'); // pad to make divisible by 8

            for (int i = 0; i < binary.Length; i += 8) //Step into the function every 8 bits
            {
                string _t = binary.Substring(i, 8); // extract 8 bits to convert
                // Convert.ToByte with base 2 throws FormatException on any character other than 0
                // or 1.
                _builder.AppendFormat("{0:X2}", Convert.ToByte(_t, 2)); // Append the hex version
            }

            return _builder.ToString();
        }

        public static string BinaryToDecimalString(string binary)
        {
            // An empty binary string gives an empty hex string, which HexToDecimalString turns
            // into "0".
            string _hex = BinaryToHexString(binary);

            return HexToDecimalString(_hex);
        }

        public static string HexToBinaryString(string hex)
        {
            // Each hex digit becomes exactly four bits, so "0A" gives "00001010" and leading zeros
            // are kept.
            return string.Join("", hex.Select(c => Convert.ToString(Convert.ToInt32(c.ToString(), 16), 2).PadLeft(4, '0')));
        }

        public static string HexToDecimalString(string hex)
        {
            // leading zero keeps the value from being read as a negative two's complement number
            return BigInteger.Parse("0" + hex, System.Globalization.NumberStyles.HexNumber).ToString();
        }
    }

}
