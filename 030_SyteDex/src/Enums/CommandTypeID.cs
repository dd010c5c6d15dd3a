/*
 * String identifiers for discovery, user, admin and internal commands. Each value is a const
 * string equal to its member name, apart from ReaderDisabled, and all values are distinct, so they
 * can serve as case labels in one switch.
 */
namespace SyteDex.Enums
{
    internal static class CommandTypeID
    {
        #region Constants

        //Discovery
        public const string GetControllerState = "GetControllerState";
        public const string GetSubcontrollerState = "GetSubcontrollerState";
        public const string GetDoorState = "GetDoorState";
        
        //User Commands
        public const string UnlockDoor = "UnlockDoor";
        public const string LockDoor = "LockDoor";
        public const string PanicModeOn = "PanicModeOn";
        public const string PanicModeOff = "PanicModeOff";

        //Admin
        public const string CardOnly = "CardOnly";
        public const string CardAndPIN = "CardAndPIN";
        public const string CardOrPIN = "CardOrPIN";
        /// <summary>
        /// FacilityCodeOnly has no counterpart in CommandTypeDescription.
        /// </summary>
        public const string FacilityCodeOnly = "FacilityCodeOnly";
        public const string PINOnly = "PINOnly";
        /// <summary>
        /// The value is DisableReader, not the member name; the matching text in
        /// CommandTypeDescription is "Disable Reader".
        /// </summary>
        public const string ReaderDisabled = "DisableReader";

        public const string MomentaryUnlock = "MomentaryUnlock";
         
        //Internal Command
        public const string GetHardwareTree = "GetHardwareTree";
        
        public const string GetUserInfo = "GetUserInfo";

        public const string GetDeviceState = "GetDeviceState";

        public const string PopulateCredentialCache = "PopulateCredentialCache";

        public const string IdentifyServer = "IdentifyServer";

        public const string RetrieveEvents = "RetrieveEvents";
        #endregion
    }
}
