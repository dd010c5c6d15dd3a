namespace UCommon.Base
{
    /// <summary>
    /// The underlying type is byte, so codes must stay within 0..255. Values run 0..76 with no
    /// gaps. Hex notation stops after 0x09 and decimal takes over from 10.
    /// </summary>
    public enum UCommandType : byte
    {
        NULL = 0x00,
        DoorStatus = 0x01,
        ChangeDoorMode = 0x02,
        ChangeReaderMode = 0x03,
        AuditTrail = 0x04,
        EventUpdate = 0x05,
        AddOrModifyCredential = 0x06,
        RemoveCredential = 0x07,
        AddOrModifyUser = 0x08,
        FullDownloadUsers = 0x09,
        RemoveUser = 10,
        ModifyTimeSchedule = 11,
        BulkDownloadTimeSchedule = 12,
        ClearTimeSchedule = 13,
        RemoveTimeSchedule = 14,
        AddOrModifySubtractiveSchedule = 15,
        AddHoliday = 16,
        RemoveHoliday = 17,
        UpdateCardFormat = 18,
        UpdateControllerTime = 19,
        InitializePanel = 20,
        UpdateControllerSettings = 21,
        RebootController = 22,
        PulseRelay = 23,
        CommandResponse = 24,
        /// <summary>
        /// Request and response are separate codes, 25 and 26.
        /// </summary>
        ControllerHeartbeatRequest = 25,
        ControllerHeartbeatResponse = 26,
        CommandStatus = 27,
        AddOrModifyAccessLevel = 28,
        BulkAddAccessLevel = 29,
        FullDownloadAccessLevel = 30,
        ClearAccessLevels = 31,
          
        RemoveAccessLevel = 32,
        GetControllerInfo = 33,
        ClearUsers = 34,
        SetDateTime = 35,
        GetDateTime = 36,
        GetCameraList = 37,
        AddOrModifyDoorSchedule = 38,
            
        RemoveDoorSchedule = 39,
        RefreshDoorSchedule = 40,
            
        GetHardwareList = 41,
        UpgradeFirmware = 42,
        RegisterCallback = 43,
        GetNewLog = 44,
        CallElevator = 45,

        DisconnectController = 46,
        ConfirmDoor = 47,
        UserCount = 48,
            
        ClearController = 49,
        ReloadControllerMemory = 50,
        RemoveController = 51,
        RemoveSubcontroller = 52,
        ResetController = 53,

        ExportUserData = 54,

        DownloadTriggers = 55,
        DownloadMacros = 56,
        ExecuteMacro = 57,
        ChangeIOMode = 58,

        ArmArea = 59,
        RequestData = 60,
        BypassPoint = 61,
        UnbypassPoint = 62,
        SilenceAlarm = 63,
        SetData = 64,
        VirtualIO = 65,
        ChangeOutputState = 66,
        SetAntiPassback = 67,
        ResetAntiPassaback = 68,

        Enrollment = 69,

        ControlPoint = 70,
        MonitorPointMasking = 71,
        DoorContactMasking = 72,

        UpdateLicense = 73,

        GetDiagnostics = 74,

        TimeScheduleCommand = 75,

        Lockdown = 76,

        // Names the ZK manager and controller use for the commands above. The ZK controller sends a whole
        // schedule list either way, so the full and the partial schedule download are one command.
        GetDoorsConfig = GetHardwareList,
        AddModifyTimeschedule = ModifyTimeSchedule,
        DeleteTimeschedule = RemoveTimeSchedule,
        AddModifyHoliday = AddHoliday,
        AddMobileCredential = AddOrModifyUser,
        AddPersonnel = FullDownloadUsers,
        AccessLevelConfigChanged = AddOrModifyAccessLevel,
        AddCardFormat = UpdateCardFormat,
        DeletePersonnel = RemoveUser,
        ZKDownloadHoliday = AddHoliday,
        ZKDownloadSchedule = ModifyTimeSchedule,
        ZKDownloadFullSchedule = ModifyTimeSchedule,
        ZKDownloadPersonnel = AddOrModifyUser,
        ZKDownloadFullPersonnel = FullDownloadUsers,
        ZKRemovePersonnel = RemoveUser,
        ZKChangeDoorMode = ChangeDoorMode,
        ZKDownloadAccessLevels = AddOrModifyAccessLevel,
        AddUser = AddOrModifyUser,
        UpdateUser = AddOrModifyUser,
        AddOrModifyMultipleEmployeeInformation = AddOrModifyUser,
        SyncUsers = FullDownloadUsers,
        UpdateUserFull = FullDownloadUsers,
        FullDownloadStart = FullDownloadUsers,
        SyncSchedules = ModifyTimeSchedule,
        UpdateTimeSchedule = ModifyTimeSchedule,
        UpdateTimeScheduleFull = BulkDownloadTimeSchedule,
        UpdateHoliday = AddHoliday,
        DownloadPrivileges = AddOrModifyAccessLevel,
        UpdateAccessLevel = AddOrModifyAccessLevel,
        SetAccessConfiguration = 77,
        UpdateFloorLevel = 78,
        RemoveObsoleteFloorLevel = 79,
        UpdateTask = 80,
        CreateTimeCode = 81,
        RemoveObsoleteTimeCode = 82,
        SetManualOperation = 83,
        SetDayMode = 84,
        SetGeneralSetting = 85,
        CredentialPresented = 86,
        FloorAccess = CredentialPresented,
        SetMap = 87,
        SendFloorMap = SetMap,
        Keepalive = ControllerHeartbeatRequest,
    }
}
