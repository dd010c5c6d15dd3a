/*
 * Event arguments that carry a raw byte array and the count of valid bytes in it.
 */
using System;

namespace UCommon.Miscellaneous
{
    public class ISSocketEventArgs : EventArgs
    {
        public byte[] data;
        public int length;

        public ISSocketEventArgs()
        { }
    }
}
