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
    }
   
    /// <summary>
    /// Values are implicit, 0 to 5.
    /// </summary>
    public enum DoorMaskType : int
    {
        MaskDoorForced,
        UnmaskDoorForced,
        MaskDoorHeld,
        UnmaskDoorHeld,
        StrikeMasked,
        StrikeNormal
    }
    
}
