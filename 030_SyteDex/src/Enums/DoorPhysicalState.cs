/*
 * Pairs each door or lock state identifier with display text: DoorPhysicalState holds const
 * values, DoorPhysicalStateDescription the matching labels, where Locked and Unlocked appear as
 * DoorLocked and DoorUnlocked.
 */
namespace SyteDex.Enums
{
    class DoorPhysicalState
    {
        #region Consts

        internal const string Unknown   = "DoorStateUnknown";
        internal const string Open      = "DoorStateOpen";
        internal const string Closed    = "DoorStateClosed";
        internal const string Fault     = "DoorStateFault";
        internal const string Forced    = "DoorStateForced";
        internal const string Held      = "DoorStateHeld";
        /// <summary>
        /// Lock states use a LockState prefix instead of DoorState, so they can be told apart from
        /// door states by value.
        /// </summary>
        internal const string Locked    = "LockStateLocked";
        internal const string Unlocked  = "LockStateUnlocked";
        #endregion
    }
    class DoorPhysicalStateDescription
    {
        #region Consts
        internal static string Unknown = "Door State : Unknown";
        internal static string Open = "Door State : Open";
        internal static string Closed = "Door State : Closed";
        internal static string Fault = "Door State : Fault";
        internal static string Forced = "Door State : Forced";
        internal static string Held = "Door State : Held";

        internal static string DoorUnlocked = "Lock State : Unlocked";
        internal static string DoorLocked = "Lock State : Locked";
        #endregion

    }
   
}
