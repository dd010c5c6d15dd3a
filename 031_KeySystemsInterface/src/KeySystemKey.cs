/*
 * Holds one key's number and maximum timeout; a new instance starts at key number 0 with a timeout
 * of 60.
 */
using System;

namespace KeySystemsInterface
{
    public class KeySystemKey
    {
        #region Members
        public UInt16 KeyNumber { get; set; }
        public UInt16 MaxTimeout { get; set; }
        #endregion

        #region Constructor
        public KeySystemKey()
        {
            KeyNumber = 0;
            MaxTimeout = 60; // Default for the lowest model keysystems
        }
        #endregion
    }
}
