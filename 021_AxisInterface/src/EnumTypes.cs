/*
 * Enumerations shared across the interface for pin polarity, door modes and layouts, REX, macros,
 * readers, supervised input states and token kinds. Several members are aliases that share another
 * member's numeric value, so they compare equal and cannot be told apart once stored.
 */
namespace AxisInterface
{
    /// <summary>
    /// Defines if the pin is Active High or Active Low
    /// </summary>
    public enum ActiveLevel
    {
        ActiveLow,
        ActiveHigh,
        /// <summary>
        /// Open equals ActiveHigh (1) and Closed equals ActiveLow (0), so Open == ActiveHigh holds.
        /// </summary>
        Open = ActiveHigh,
        Closed = ActiveLow
    }

    public enum AxisDoorMode
    {
        Locked,
        Unlocked,
        Accessed,
        Blocked,
        LockedDown,
        LockedOpen,
        DoubleLocked,
        ReleaseLockDown,
        ReleaseLockedOpen
    }

    public enum DoorSetup
    {
        OneDoor,
        OneDoorTwoReader,
        TwoDoor,
        ElevatorControl,
        /// <summary>
        /// These aliases reuse OneDoor (0) and TwoDoor (2), so all three one-reader names equal
        /// OneDoor.
        /// </summary>
        OneDoorOneReader = OneDoor,
        OneDoorOneReaderIn = OneDoor,
        OneDoorOneReaderOut = OneDoor,
        TwoDoorTwoReaders = TwoDoor,
        TwoDoorsTwoReaders = TwoDoor
    }

    public enum REXType
    {
        NoREX,
        SingleREX
    }

    /// <summary>
    /// The macro type.
    /// </summary>
    public enum MacroType
    {
        Mantrap,
        EventTriggersOutput,
        InputTriggersReadermode,
        FirstManInUnlock,
        FirstManInLock,
        InputTriggersOutput,
        LinkFormC,
        ReaderControl,
        LockDown,
        KeypadBeepandLED,
        MomentaryUnlockDoor,
        NotifyAction_KeypadEventTrigger
    }

    /// <summary>
    /// The reader type
    /// </summary>
    public enum ReaderType
    {
        Wiegand,
        RS485_Half_OSDP,
        RS485_Half_HADP,
        RS485_Full_OSDP,
        RS485_Full_HADP,
        None,
        Not_Present = None,
        /// <summary>
        /// Not_Present shares None's value 5 and TwoWire continues at 6, so adding a member before
        /// None renumbers every later member.
        /// </summary>
        TwoWire,
        RS485,
        RFID,
        InternalHID,
        InternalAba,
        InternalOptitouch,
        Keypad
    }

    /// <summary>
    /// The supervised state of I/O
    /// </summary>
    public enum SupervisedState
    {
        Shorted,
        Closed,
        Open,
        Cut
    }

    /// <summary>
    /// With no access modifier this enum is internal to the assembly.
    /// </summary>
    enum TokenType
    {
        Reader,
        REX,
        Door,
        IDPointToken,
        AccessPointToken,
        DoorToken
    }
}
