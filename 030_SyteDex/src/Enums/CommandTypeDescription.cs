/*
 * Display text for reader-mode, door and panic commands; each member name also appears in
 * CommandTypeID, though CardOrPin and CardAndPin are spelled there as CardOrPIN and CardAndPIN.
 */
namespace SyteDex.Enums
{
    static class CommandTypeDescription
    {
        #region Constants
        public const string ReaderDisabled = "Disable Reader";
        public const string CardOnly = "Card Only";
        public const string PINOnly = "PIN Only";
        public const string CardOrPin = "Card or PIN";
        public const string CardAndPin = "Card and PIN";
        public const string MomentaryUnlock = "Momentary Unlock";
        public const string UnlockDoor = "Unlock Door";
        public const string LockDoor = "Lock Door";
        
        public const string PanicModeOn = "Panic Mode : On";
        public const string PanicModeOff = "Panic Mode : Off";

        #endregion
    }
}
