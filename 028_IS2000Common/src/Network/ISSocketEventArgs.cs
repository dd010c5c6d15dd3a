/*
 * Event arguments carrying a byte array and an integer length.
 */
using System;

namespace IS2000Common.Network
{
    public class ISSocketEventArgs : EventArgs
    {
        public Byte[] data;
        public int length;
    }
}
