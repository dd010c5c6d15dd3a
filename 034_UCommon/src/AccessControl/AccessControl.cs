/*
 * Translates small integer reader-mode codes 1 to 8 into ReaderMode members.
 */
namespace UCommon.AccessControl
{
    public static class AccessControl
    {
        /// <summary>
        /// The input is its own numbering, not ReaderMode values: 3 gives Rex_Only (0x11), not
        /// Locked (0x03), and 1 gives Disabled (0x00). Any other input, such as 0, 9 or a negative
        /// value, returns ReaderMode.Default (0x17).
        /// </summary>
        public static ReaderMode DecodeReaderMode(int mode)
        {
            var readerMode = ReaderMode.Default;
            switch (mode)
            {
                case 1:
                    readerMode = ReaderMode.Disabled;
                    break;
                case 2:
                    readerMode = ReaderMode.Unlocked;
                    break;
                case 3:
                    readerMode = ReaderMode.Rex_Only;
                    break;
                case 4:
                    readerMode = ReaderMode.Facility;
                    break;
                case 5:
                    readerMode = ReaderMode.Card_Only;
                    break;
                case 6:
                    readerMode = ReaderMode.PIN;
                    break;
                case 7:
                    readerMode = ReaderMode.CardAndPIN;
                    break;
                case 8:
                    readerMode = ReaderMode.CardOrPIN;
                    break;
            }
            return readerMode;
        }
    }
}
