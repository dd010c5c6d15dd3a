namespace AxisInterface
{
    /// <summary>
    /// Defines if the pin is Active High or Active Low
    /// </summary>
    public enum ActiveLevel
    {
        ActiveLow,
        ActiveHigh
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
        ElevatorControl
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
        InputTriggersOutput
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
        None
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
