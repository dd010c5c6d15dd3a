namespace UCommon.Base
{
    /// <summary>
    /// Line codes of the IS2000 command files (the first field of each line), as written by
    /// IS2000_Library's download functions and read by the other IS2000 drivers (017, 020).
    /// ControlTimeSchedule, DisableTimeSchedule, ResetControllerDefaults, ResetHardware,
    /// SetDaylightSavingTime and AddUserRecordType8 are written nowhere in these sources: their
    /// codes are this library's own and stay clear of the others.
    /// </summary>
    public enum CommandType : int
    {
        AddInputs = 110,
        AddOutputs = 111,
        AddReaderParameters = 112,
        SingleOutputControl = 114,
        SetAccessPointData = 115,
        AddAccessLevelRecord = 116,
        AddTrigger = 117,
        ExecuteProcedure = 118,
        UpgradeFirmwarePackage = 206,
        ResetController = 301,
        IS2000TimeSync = 302,
        AddUserRecord = 304,
        MaskInput = 306,
        CloseReader = 307,
        SetReaderMode = 308,
        SetIOBrdContctMask = 309,
        SetIOBrdStrkMask = 310,
        SetIOBrdControllerOutput = 311,
        ControlTimeSchedule = 313,
        ExecuteMacro = 314,
        DisableTimeSchedule = 316,
        SetControllerAddress = 318,
        ResetControllerDefaults = 322,
        ResetHardware = 323,
        SetDaylightSavingTime = 324,
        AddCardFormat = 1102,
        AddtimeSchedule = 1103,
        AddHolidayRecord = 1104,
        AddAccessLevel = 1105,
        AddUserRecordType2 = 2304,
        AddPersonnelCredentialList = 2305,
        AddUserRecordType4 = 4304,
        AddUserRecordType5 = 5304,
        AddUserRecordType8 = 8304
    }
}
