/*
 * Event data that pairs a byte array with a length value.
 */
using System;

namespace DalleMex.Milestone
{
    public class ISSocketEventArgs : EventArgs
    {
        public byte[] data;
        public int length;
        public ISSocketEventArgs()
        {

        }
    }
}
