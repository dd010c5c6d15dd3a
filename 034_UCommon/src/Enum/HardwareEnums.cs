namespace UCommon.Enum
{ 
    /// <summary>
    /// Values are implicit, 0 to 9. Inserting a member renumbers everything after it.
    /// </summary>
    public enum AccessConfigType : int
    {
        Single,
        Primary,
        Secondary,
        Turnstile,
        Elevator_NoFloorFeedback,
        Elevator_FloorFeedback,
        Elevator_Otis,
        Elevator_Veldadex,
        Elevator_TyssenKrupp,
        Elevator_Mitsubishi,
        // Names the Axis driver uses: a door of its own, and a reader that only monitors its master door.
        DOOR = Single,
        MONITOR_ONLY = Secondary,
        // Names the Z9 controllers use for an access point paired with a master (MasterAP).
        Slave = Secondary,
        APGroup1 = Secondary,
        Exclusive = Secondary,
    }
   
    /// <summary>
    /// Values are implicit, 0 to 5; the Z9 names take 6 to 9.
    /// </summary>
    public enum DoorMaskType : int
    {
        MaskDoorForced,
        UnmaskDoorForced,
        MaskDoorHeld,
        UnmaskDoorHeld,
        StrikeMasked,
        StrikeNormal,
        // Names the Z9 controller uses: door reader-mode changes and unlock sent through door masking.
        CardOnly = 6,
        Both = 7,
        PinOnly = 8,
        Unlock = 9,
    }
    
}
