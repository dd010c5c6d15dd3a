/*
 * Maps ZK numeric event codes to names. A member with no value takes the previous value plus one,
 * so AccessDenied is 23 and DoorClosed is 201.
 */
namespace DalleMex.ZK
{
    internal enum ZKEventCode
    {
        AccessGranted = 0,
        AccessGrantedDoorUnlocked,
        MomentaryUnlock = 8,
        RemoteLock = 9,
        AccessDeniedTime = 22,
        AccessDenied,
        AccessDeniedNotInDatabase = 27,
        DoorHeldOpen,
        ReaderModeDisabled = 39,
        AccessDeniedCard = 42,
        DoorLocked = 63,
        AccessDeniedHighTemperature = 68,
        AccessDeniedNoMask,
        DoorTamper = 100,
        DoorForced = 102,
        DoorOpened = 200,
        DoorClosed,
        RequestToExit,
        UnlockDoor = 205,
        /// <summary>
        /// Takes 206, after UnlockDoor's 205.
        /// </summary>
        SubcontrollerOnline,
        RequestToExitDoorNotUsed = 209,
        /// <summary>
        /// SubcontrollerOnline2 has its own code, 214.
        /// </summary>
        SubcontrollerOnline2 = 214,
        MonitorPointInactive = 220,
        MonitorPointActive,
        LockdownOn = 233,
        LockdownOff,
        SubcontrollerOffline = 700
    }
}
