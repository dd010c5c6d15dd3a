namespace SyteDex.Enums
{
    /// <summary>
    /// The operating mode of a reader
    /// </summary>
    enum DoorReaderMode
    {
        /// <summary>
        /// Operating mode is disabled. This disallows all but REX access.
        /// </summary>
        Disabled = 0,
        /// <summary>
        /// The reader is disabled allowing any credential at this reader to enter.
        /// </summary>
        Unlocked = 1,
        /// <summary>
        /// The reader is locked and no credentials will grant access.
        /// </summary>
        Locked = 2,
        /// <summary>
        /// Read Facility Card Number Only. The reader will filter out unwanted credentials by only looking at the portion of the credential assigned to facility number.
        /// </summary>
        Facility = 3,
        /// <summary>
        /// Read Card Number Only. The reader will allow access if the credential contains a cardholder registered to it.
        /// </summary>
        Card_Only = 4,
        /// <summary>
        /// Read Credential Raw Card Number Only.The reader will allow access if the credential contains a cardholder registered to it.
        /// </summary>
        CardRaw_Only = 5,
        /// <summary>
        /// Read Credential Pin Code Only.The reader will allow access if the user enters the same pin registered to it.
        /// </summary>
        PIN = 6,
        /// <summary>
        /// Read Credential Raw Number And Pin Code.The reader will allow access if the credential contains a cardholder registered to it and the user enters the same pin assigned to it.
        /// </summary>
        CardRaw_And_PIN = 7,
        /// <summary>
        /// Read Card Number And Pin Code.The reader will allow access if the credential contains a cardholder registered to it and the user enters the same pin assigned to it.
        /// </summary>
        CardAndPIN = 8,
        /// <summary>
        /// Read Credential Raw Card Number Or Pin Code. The reader will allow access if the credential contains a cardholder registered to it or the user enters the same pin assigned to it.
        /// </summary>
        CardRaw_Or_PIN = 9,
        /// <summary>
        /// Read Card Number Or Pin Code.  The reader will allow access if the credential contains a cardholder registered to it or the user enters the same pin assigned to it.
        /// </summary>
        CardOrPIN = 10,
    }
}
