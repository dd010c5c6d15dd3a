/*
 * Reads and writes big-endian unsigned integers and unpacks a four-byte timestamp into a DateTime.
 * The readers take an array and a start offset and read four or two bytes from there. GetBytes
 * reverses the integer readers, and the methods share no state.
 */
using System;

namespace DalteDor
{
    public static class BoschConverter
    {
        /// <summary>
        /// Convert bytes to uint, Big-endian
        /// </summary>
        public static UInt32 ToUInt32(byte[] data, int startIndex)
        {
            // The first byte goes to the top eight bits, so bytes 01 02 03 04 read as 0x01020304,
            // taken from startIndex through startIndex+3.
            return (UInt32)(
                (data[startIndex++] << 8 << 8 << 8) +
                (data[startIndex++] << 8 << 8) +
                (data[startIndex++] << 8) +
                (data[startIndex])
                );
        }

        /// <summary>
        /// Convert bytes to ushort, Big-endian
        /// </summary>
        public static UInt16 ToUInt16(byte[] data, int startIndex)
        {
            return (UInt16)((data[startIndex++] << 8) + data[startIndex]);
        }

        /// <summary>
        /// Convert Bosch time stamp format to DateTime
        /// </summary>
        public static DateTime BoschTimestampToDateTime(byte[] data, int startIndex)
        {
            // Year
            int year = data[startIndex];
            // From the top bit down, the four bytes hold six bits of years after 2010, then four
            // bits of month, five of day, five of hour, six of minute and six of second.
            year = (2010 + (ushort)(year >> 2));

            // Month
            byte month = data[startIndex];
            // Each shift yields an int, so the byte cast is what drops the bits pushed past bit 7.
            // Shifting left then right keeps only the field's bits, here the low two bits of byte
            // 0.
            month = (byte)(month << 6);
            month = (byte)(month >> 4);

            byte monthTmp = data[startIndex + 1];
            monthTmp = (byte)(monthTmp >> 6);

            // Byte 0 ending in 01 and byte 1 starting with 01 give month 5.
            month = (byte)(month | monthTmp);

            // Day
            byte day = data[startIndex + 1];
            day = (byte)(day << 2);
            // Keeps bits 5 to 1 of byte 1.
            day = (byte)(day >> 3);

            // Hour
            byte hour = data[startIndex + 1];

            hour = (byte)(hour << 7);
            // Bit 0 of byte 1 becomes bit 4 of the hour, and the high nibble of byte 2 fills the
            // bits below it.
            hour = (byte)(hour >> 3);

            byte hourTmp = data[startIndex + 2];
            hourTmp = (byte)(hourTmp >> 4);

            hour = (byte)(hour | hourTmp);

            // Minnute
            byte min = data[startIndex + 2];
            min = (byte)(min << 4);

            // Moves the low nibble of byte 2 into the top four of the minute's six bits.
            min = (byte)(min >> 2);

            byte minTmp = data[startIndex + 3];
            minTmp = (byte)(minTmp >> 6);

            min = (byte)(min | minTmp);

            // Second
            byte second = data[startIndex + 3];
            second = (byte)(second << 2);

            // Clears the two minute bits, leaving the low six as seconds.
            second = (byte)(second >> 2);

            // Make DateTime
            DateTime result = new DateTime(year, month, day, hour, min, second);

            // A month of 0 or above 12, a day of 0, or an hour, minute or second out of range
            // makes the constructor above throw ArgumentOutOfRangeException.
            return result;

        }

        /// <summary>
        /// Convert uint to bytes, Big-endian
        /// </summary>
        public static byte[] GetBytes(UInt32 data)
        {
            // Writes the most significant byte first, so ToUInt32 reads it back unchanged.
            return new byte[]
            {
                (byte)(data >> 24),
                (byte)(data >> 16),
                (byte)(data >> 8),
                (byte)(data)
            };
        }

        /// <summary>
        /// Convert ushort to byte, Big-endian
        /// </summary>
        public static byte[] GetBytes(UInt16 data)
        {
            // Writes the high byte first, the order ToUInt16 expects.
            return new byte[]
            {
                (byte)(data >> 8),
                (byte)(data)
            };
        }
    }
}
