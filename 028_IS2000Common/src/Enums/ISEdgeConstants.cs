using System;

namespace IS2000Common.Enums
{
    /// <summary>
    /// Anti-passback enforcement style for a reader or area.
    /// </summary>
    public enum AntiPassbackType
    {
        None,
        Hard,
        Soft,
        // Names the parts use for the same three modes (017: Off/Timed/Strict and Disabled).
        Disabled = None,
        Off = None,
        Timed = Soft,
        Strict = Hard
    }

    /// <summary>
    /// Credential formats a controller can be configured to read. Unknown is the last member.
    /// </summary>
    public enum CardType
    {
        Corporate_1000,
        Corporate_1000_48,
        Dallas,
        HID_Proprietary_33_bit,
        HID_Proprietary_34_bit,
        Magstripe,
        Magstripe_Track_2,
        Mifare_1K,
        Mifare_4K,
        Mifare_Desfire,
        Mifare_Ultralight,
        PIN,
        PROX_H10301,
        PROX_H10302,
        PROX_H10304,
        PROX_Raw,
        SID_0_CID_32,
        SID_0_CID_64,
        SID_32_CID_32,
        Solid_Dallas,
        Unknown
    }

    public enum IOType
    {
        Input,
        SupervisedInput,
        Output,
        InputAlwaysActive,
        notUsed
    }

    /// <summary>
    /// Status reported for a command. Finished is explicitly 0.
    /// </summary>
    public enum ISCommandStatus
    {
        Finished = 0x00,
        Exeucted,
        NoExecute,
        Error
    }

    /// <summary>
    /// Stored as a byte. Values are implicit and run from NULL = 0 in declaration order, so
    /// inserting or reordering members renumbers everything after them, and any persisted or
    /// transmitted value would then mean something else. Add new members only at the end, and keep
    /// the total at or below 256.
    /// </summary>
    public enum ISCommandType : byte
    {
        NULL = 0,
        DoorStatus,
        ChangeDoorMode,
        ChangeReaderMode,
        AuditTrail,
        EventUpdate,
        AddOrModifyCredential,
        RemoveCredential,
        AddOrModifyUser,
        FullDownloadUsers,
        RemoveUser,
        ModifyTimeSchedule,
        BulkDownloadTimeSchedule,
        ClearTimeSchedule,
        RemoveTimeSchedule,
        AddOrModifySubtractiveSchedule,
        AddHoliday,
        RemoveHoliday,
        UpdateCardFormat,
        UpdateControllerTime,
        InitializePanel,
        UpdateControllerSettings,
        RebootController,
        PulseRelay,
        CommandResponse,
        ControllerHeartbeatRequest,
        ControllerHeartbeatResponse,
        CommandStatus,
        AddOrModifyAccessLevel,
        BulkAddAccessLevel,
        FullDownloadAccessLevel,
        ClearAccessLevels,
        RemoveAccessLevel,
        GetControllerInfo,
        ClearUsers,
        SetDateTime,
        GetDateTime,
        GetCameraList,
        AddOrModifyDoorSchedule,
        RemoveDoorSchedule,
        RefreshDoorSchedule,
        GetHardwareList,
        UpgradeFirmware,
        RegisterCallback,
        GetNewLog,
        CallElevator,
        DisconnectController,
        ConfirmDoor,
        UserCount,
        ClearController,
        ReloadControllerMemory,
        RemoveSubcontroller,
        ResetController,
        ExportUserData,
        AddTriggersAndMacros,
        ClearTriggersAndMacros,
        ChangeIOMode,
        ArmArea,
        RequestData,
        BypassPoint,
        UnbypassPoint,
        SilenceAlarm,
        SetData,
        VirtualIO,
        ChangeOutputState,
        SetAntiPassback,
        ResetAntiPassaback,
        Enrollment,

        // Appended: commands and messages named by the drivers (021 024 026 029 031 032).
        ControllerOffline,
        ControllerCommFailure,
        ControllerHeartbeatFailed,
        Delete,
        Modify,
        EditPersonnelAddFinished,
        EditPersonnelRemoveFinished,
        PollPoints,
        QueueCountChanged,
        REPLY_GENERIC_CONTROLLER,
        REPLY_GENERIC_POINT_STATUS,
        RealtimeMessageAvailable,
        UpdateProperty,
        Users,
        BulkAddOrModifyTimeSchedule,
        AddedUserToPanel,
        DeletedUserFromPanel,
        ArmPanel,
        DisarmPanel,
        ChangeSpecificUserCardNumber,
        ChangePanelHostPortNumber,
        ConnectToNewPanel,
        CreateSite,
        GetReaderStatus,
        GetPartitionStatus,
        GetPoint,
        PerformOutputFunction,
        SaveNewControllerSettings,
        ControllerComStatus,
        DoorList,
        ReloadDoor,
        RemoveAccessPoint,
        ClearSchedule,
        ControllerDownload,
        HardwareVersion,
        Disable,
        EventDownload,
        UnitModify,
        OutputControl,
        LocalOutput,
        VeldadexELIData,
        VeldadexDOPData,
        ISMsgs,

        // Other names for the commands above: a manager queues a command under one name and its
        // controller dispatches on another, so both names carry one value.
        AddModifyUser = AddOrModifyUser,
        UpdateSingleUser = AddOrModifyUser,
        AddedUser = AddOrModifyUser,
        AddOrEditUser = AddOrModifyUser,
        CardholderModify = AddOrModifyUser,
        DeleteSingleUser = RemoveUser,
        RemovedUser = RemoveUser,
        CardholderDelete = RemoveUser,
        DELETEUSER = RemoveUser,
        UserData = RemoveUser,
        FullDownloadUser = FullDownloadUsers,
        FullUserDownload = FullDownloadUsers,
        CardholderDownloadAll = FullDownloadUsers,
        DownloadUser = FullDownloadUsers,
        ClearCredentialMemory = ClearUsers,
        AddModifyTimeSchedule = ModifyTimeSchedule,
        UpdateUserSchedule = ModifyTimeSchedule,
        AddOrModifyTimeSchedule = ModifyTimeSchedule,
        AddOrModifyTimeSchedules = BulkDownloadTimeSchedule,
        FullDownloadTimeschedule = BulkDownloadTimeSchedule,
        DeleteUserSchedule = RemoveTimeSchedule,
        ClearUserSchedule = ClearTimeSchedule,
        AddModifySubtractiveSchedule = AddOrModifySubtractiveSchedule,
        UpdateTimeAndAccess = AddOrModifySubtractiveSchedule,
        AddOrModifyBlackout = AddOrModifySubtractiveSchedule,
        AddOrModifyHolidays = AddOrModifySubtractiveSchedule,
        AddModifyHolidayGroup = AddHoliday,
        RemoveHolidayGroup = RemoveHoliday,
        AddModifyCardFormat = UpdateCardFormat,
        UpdateCardFormats = UpdateCardFormat,
        MODIFY_CARD_FORMAT = UpdateCardFormat,
        SendCardFormat = UpdateCardFormat,
        CredentialModify = UpdateCardFormat,
        SetTimezone = SetDateTime,
        TimeSynchronization = SetDateTime,
        SyncSystemTime = SetDateTime,
        DateTime = SetDateTime,
        DateTimeSet = SetDateTime,
        DateTimeGet = GetDateTime,
        SystemTime = GetDateTime,
        GetSystemTime = GetDateTime,
        ControllerTime = GetDateTime,
        GetControllerInformation = GetControllerInfo,
        ControllerInfo = GetControllerInfo,
        TestCommand = GetControllerInfo,
        UpdatePanelSettings = UpdateControllerSettings,
        UpdateSettings = UpdateControllerSettings,
        UpdateLockSettings = UpdateControllerSettings,
        UpdateControllerConfiguration = UpdateControllerSettings,
        ControllerReboot = RebootController,
        MomentaryUnlockDoor = PulseRelay,
        ActivateStrike = PulseRelay,
        SetIOState = PulseRelay,
        AddModifyAccessLevel = AddOrModifyAccessLevel,
        AccessGroupModify = AddOrModifyAccessLevel,
        BulkAddModifyAccessLevel = BulkAddAccessLevel,
        BulkAddOrModifyAccessLevel = BulkAddAccessLevel,
        AccessLevelDownload = FullDownloadAccessLevel,
        FullAccessLevelDownload = FullDownloadAccessLevel,
        AccessGroupSetAll = FullDownloadAccessLevel,
        DownloadAccessLevels = FullDownloadAccessLevel,
        RemoveatIndex = RemoveAccessLevel,
        AccessGroupDelete = RemoveAccessLevel,
        ClearAccessLevel = ClearAccessLevels,
        StatusUpdate = DoorStatus,
        RequestDoorStatus = DoorStatus,
        ChangeDoorModes = ChangeIOMode,
        ChangeIO = ChangeIOMode,
        SetIODefinition = ChangeIOMode,
        UpdateDoorState = ChangeDoorMode,
        SETDOORSTATE = ChangeDoorMode,
        DoorResetRelay = ChangeDoorMode,
        UpdateReaderOperationalMode = ChangeReaderMode,
        DoorModeChange = ChangeReaderMode,
        GetAuditTrail = AuditTrail,
        RequestAuditTrail = AuditTrail,
        EventReceived = EventUpdate,
        Events = EventUpdate,
        Log = GetNewLog,
        SetDoorSchedule = AddOrModifyDoorSchedule,
        AddOrModifyDeviceGroupAreaSchedules = AddOrModifyDoorSchedule,
        AddOrModifySchedule = AddOrModifyDoorSchedule,
        ClearDeviceGroupAreaSchedules = ClearSchedule,
        RefreshDeviceGroupAreaSchedules = RefreshDoorSchedule,
        RefreshSchedule = RefreshDoorSchedule,
        UpgradeController = UpgradeFirmware,
        AddModifyTriggerMacro = AddTriggersAndMacros,
        AddTriggerAndMacro = AddTriggersAndMacros,
        AddTriggerAndMacros = AddTriggersAndMacros,
        ClearTriggerMacro = ClearTriggersAndMacros,
        ClearTriggerAndMacro = ClearTriggersAndMacros,
        ClearAllTriggerAndMacro = ClearTriggersAndMacros,
        ChangeRelayState = ChangeOutputState,
        UpdateOutputState = ChangeOutputState,
        SetOutput = ChangeOutputState,
        SetVirtualIO = VirtualIO,
        TriggerVirtualRelay = VirtualIO,
        SetAPB = SetAntiPassback,
        ResetAPB = ResetAntiPassaback,
        ResetAntiPassback = ResetAntiPassaback,
        AreaArm = ArmArea,
        SilenceArea = SilenceAlarm,
        AreaSilenceBell = SilenceAlarm,
        GETCONTROLLERDATAREQUEST = RequestData,
        GetUser = RequestData,
        DataUpload = RequestData,
        SETCONTROLLERDATAREQUEST = SetData,
        SetDoorCommand = SetData,
        UpdateKeyProperties = SetData,
        DataDownload = SetData,
        KeySysCustom = OutputControl,
        ConfirmLock = ConfirmDoor,
        GetUserCount = UserCount,
        DirectoryCount = UserCount,
        GetDoorList = DoorList,
        RemoveDoor = RemoveAccessPoint,
        ClearDSR = ClearController,
        ReestablishCommunication = RegisterCallback,
        HeartBeat = ControllerHeartbeatRequest,
        SendHearbeat = ControllerHeartbeatRequest,
        DeleteController = ControllerOffline,
        DELETE_CONTROLLER = ControllerOffline,
        CameraList = GetCameraList,
        SETMODE = VeldadexELIData,
        WRITEISDATA = VeldadexDOPData
    }

    /// <summary>
    /// Event codes backed by ushort. Every value is implicit and counts up from
    /// MONITOR_POINT_DISARMED = 0 in declaration order, so the number for each event depends on its
    /// position. Inserting, removing or reordering a member shifts every later code and breaks any
    /// stored or exchanged values. Append new events at the end.
    /// </summary>
    public enum ISEventID : ushort
    {
        #region Input

        //Locator Events

        /// <summary>
        /// This event is reported when an Input Locator Monitor point that is disarmed goes active
        /// 
        /// </summary>
        MONITOR_POINT_DISARMED = 0,

        /// <summary>
        /// This event is reported after an Input Locator Monitor point goes Active and it is Armed, causing an Alarm
        /// 
        /// </summary>
        MONITOR_POINT_ARMED,

        /// <summary>
        /// This event reported after a point goes Active that already had an exit delay counting down, which means 
        /// the point did not go inactive before the exit delay expired.
        /// 
        /// </summary>
        ENTRY_EXIT_DELAY_IN_PROGRESS,

        /// <summary>
        /// This event is reported when an exit delay is allowed to Time Out and generate an Alarm using the Alarm 
        /// Event ID (35) and the Event Info Text as defined by the Configuration Window.
        /// 
        /// </summary>
        ENTRY_EXIT_DELAY_DISARMED,

        /// <summary>
        /// This event is reported when the point is either in an Off Line condition or when the point is in the mode 
        /// of attempting to establish online communications
        /// 
        /// </summary>
        MONITOR_POINT_OFFLINE,

        /// <summary>
        /// This event is reported the first time after power-up that the Locator IR Monitor point physical element 
        /// (the Mini Module) does not respond to the address location that all active points are assigned, or will 
        /// have to have their addresses assigned.
        /// 
        /// </summary>
        MONITOR_POINT_NOT_ATTACHED,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point goes from active to inactive for all Input 
        /// Types
        /// </summary>
        MONITOR_POINT_INACTIVE,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point goes from inactive to active for all Input 
        /// Types
        /// </summary>
        MONITOR_POINT_ACTIVE,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point local input is configured as NC-ELR and the 
        /// local device wiring TO GROUND is faulted for Input Type R21
        /// 
        /// </summary>
        MONITOR_POINT_FAULT_GROUNDED,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point local input is configured as NC-ELR and the 
        /// local device wiring ACROSS ITSELF is faulted for Input Type R21 AND Supervised Input Type R22
        /// 
        /// </summary>
        MONITOR_POINT_FAULT_SHORTED_LOOP,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point local input is configured as NC-ELR and the 
        /// local device wiring does not have the ELR End Of Line (EOL) resistor present OR there is wiring to the 
        /// local input of NC-ELR and there is no device present for Input Type R21
        /// 
        /// </summary>
        MONITOR_POINT_FAULT_OPEN_LOOP,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point local input is configured as NC-ELR and the 
        /// local device wiring across PLUS and MINUS is faulted with steady state AC or DC Voltage
        /// for Input Type R21
        /// 
        /// </summary>
        MONITOR_POINT_FAULT_FOREIGN_VOLTAGE,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point local input is configured as NC-ELR and 
        /// the local device wiring across PLUS and MINUS is faulted with oscillating frequencies in the range of AC
        /// power lines for Input Type R21
        /// 
        /// </summary>
        MONITOR_POINT_FAULT_OSCILLATING_VOLTAGE,
        #endregion

        #region Door

        /// <summary>
        /// This event is reported when a controlled door had been opened normally and when a timed out lock 
        /// condition is re-secured, the door was left open
        /// </summary>
        DOOR_HELD_OPEN,

        /// <summary>
        /// This event is reported when a controlled door is forced open
        /// 
        /// </summary>
        DOOR_FORCE_OPEN,

        /// <summary>
        /// This event is reported when a Local Input mode input is configured as the Request To Exit input and the local input has changed state to active
        /// </summary>
        REQUEST_TO_EXIT,

        /// <summary>
        /// This event is reported when a strike door changes to the normal closed state in the locked condition
        /// 
        /// </summary>
        DOOR_IS_CLOSED,

        /// <summary>
        /// This event is reported when a strike door changes to the open state in the unlocked condition
        /// 
        /// 
        /// </summary>
        DOOR_IS_OPEN,

        /// <summary>
        /// This event is reported when a Local Input mode input is configured as the Request To Exit input you press 
        /// the exit button and the door does not open within then two second Door Used presentation window 
        /// window else if the door is opened and then closed the use is reported.
        /// 
        /// 
        /// </summary>
        REQUEST_TO_EXIT_DOOR_USED,

        /// <summary>
        /// This event is reported when a Request to Exit is made and the door does not open within the two second 
        /// Door Used presentation window else if the door is opened and then closed the use is reported.
        /// 
        /// </summary>
        REQUEST_TO_EXIT_DOOR_NOT_USED,
        #endregion

        #region Locator Monitor States
        //Locator --> Monitor Alarm Event Reporting.

        /// <summary>
        /// This event is reported when an Input Locator Monitor point that is disarmed goes from active to inactive for all Input Types
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_INACTIVE,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point that is disarmed goes from inactive to active for all Input Types
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_ACTIVE,

        /// <summary>
        /// This event is reported when a disarmed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring to ground is faulted for Input Type R21
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_FAULT_GROUNDED,

        /// <summary>
        /// This event is reported when a disarmed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring across itself is faulted for Input Type R21 and Supervised Input Type R22
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_FAULT_SHORTED,

        /// <summary>
        /// This event is reported when a disarmed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring does not have the ELR End Of Line (EOL) resistor present OR there is wiring to the local input of NC-ELR and there is no device present for Input Type R21
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_FAULT_OPEN,

        /// <summary>
        /// This event is reported when a disarmed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring across PLUS and MINUS is faulted with steady state AC or DC Voltage for Input Type R21
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_FAULT_FOREIGN_VOLTAGE,

        /// <summary>
        /// This event is reported when a disarmed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring across PLUS and MINUS is faulted with oscillating frequencies in the range of AC power lines for Input Type R21
        /// 
        /// </summary>
        DISARMED_MONITOR_POINT_FAULT_OSCILLATING_VOLTAGE,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point goes from active to inactive for all Input Types
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_INACTIVE,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point goes from inactive to active for all Input Types
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_ACTIVE,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring to ground is faulted for Input Type R21
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_GROUNDED,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring across itself is faulted for Input Type R21 and Supervised Input Type R22
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_SHORTED,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring does not have the ELR End Of Line (EOL) resistor present OR there is wiring to the local input of NC-ELR and there is no device present for Input Type R21
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_OPEN,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring across PLUS and MINUS is faulted with steady state AC or DC Voltage for Input Type R21
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_FOREIGN_VOLTAGE,

        /// <summary>
        /// This event is reported when a delayed Input Locator Monitor point local input is configured as NC-ELR and the local device wiring across PLUS and MINUS is faulted with oscillating frequencies in the range of AC power lines for Input Type R21
        /// 
        /// </summary>
        DELAYED_MONITOR_POINT_OSCILLATING_VOLTAGE,

        /// <summary>
        /// This event is reported when a disarmed Input Locator Monitor point goes back into the secure state from the change state condition
        /// 
        /// </summary>
        MONITOR_POINT_SECURE,

        /// <summary>
        /// This event is reported when an armed Input Locator Monitor point detects a change state condition and the point is configured as an ALARM
        /// 
        /// </summary>
        MONITOR_POINT_ALARM,

        /// <summary>
        /// This event is reported when an Input Locator Monitor point is in the state of counting down before becoming ARM
        /// 
        /// </summary>
        MONITOR_POINT_EXIT_DELAY,

        /// <summary>
        /// This event is reported when an armed Input Locator Monitor point is counting down before generating an Alarm which was configured to have a count down delay
        /// 
        /// </summary>
        MONITOR_POINT_ENTRY_DELAY,

        #endregion

        #region Output

        /// <summary>
        /// This event is reported when a Locator output controller had been deactivated, either as a normal condition or by various steps of a macro
        /// 
        /// </summary>
        CONTROL_POINT_DEACTIVATED,

        /// <summary>
        /// This event is reported when a Locator output controller had been activated, either as a normal condition or by various steps of a macro
        /// 
        /// </summary>
        CONTROL_POINT_ACTIVATED,

        /// <summary>
        /// This event is reported when a Strike or Door Output Element has been commanded into the lock state
        /// from the locked state
        /// 
        /// </summary>
        DOOR_IS_LOCKED,

        /// <summary>
        /// This event is reported when a Strike or Door Output Element has been commanded into the unlock state from locked state or has been automatically commanded into the unlock state.
        /// 
        /// </summary>
        DOOR_IS_UNLOCKED,

        /// <summary>
        /// This event is reported when a Locator output controller had been momentarily pulsed, either as
        /// a normal condition or by various steps of a macro
        /// 
        /// </summary>
        CONTROL_POINT_PULISE,

        /// <summary>
        /// This event is reported when a Strike or Door Output Element has been commanded into the unlock state from locked state by a temporary macro and left there for the pulse time, and the macro terminated 
        /// </summary>
        MOMENTARY_UNLOCK,

        #endregion

        #region Other/Undefined

        /// <summary>
        /// This event is reported when access was granted at a controlled door and the reader had ACTIVATED both dedicated latch outputs of R11 and R12
        /// 
        /// </summary>
        ACCESS_GRANTED,

        /// <summary>
        /// This event is reported when access was granted, relays over-ridden, at a controlled door and the reader had ACTIVATED both dedicated latch outputs of R11 and R12
        /// 
        /// </summary>
        ACCESS_GRANTED_UNLOCKED,

        /// <summary>
        /// This event is reported when the lock had timed (barring Facility Code and Office First modes), the Request to Exit had not secured, and Door Never Used was engaged when access was completed at a controlled door 
        /// </summary>
        ACCESS_GRANTED_DOOR_NOT_USED,

        /// <summary>
        /// This event is reported when access was completed, all presentation windows expired, and Door Used was engaged and reported 
        /// </summary>
        ACCESS_GRANTED_DOOR_USED,

        /// <summary>
        /// This Event is reported when the Access Level for an ordinary user is granted and a Duress Credential has been used
        /// </summary>
        ACCESS_GRANTED_DOOR_USED_DURESS,

        /// <summary>
        /// This Event is reported when a user with the Duress Attribute is granted access and the duress Credential is presented
        /// </summary>
        ACCESS_GRANTED_DOOR_NOT_USED_DURESS,

        /// <summary>
        /// This event is reported when an access request was denied because the card is not in the access level for the reader or that location in the system
        /// 
        /// </summary>
        ACCESS_DENIED_LEVEL,

        /// <summary>
        /// This event is reported when the access request was denied because the time schedule was not active for the reader or that location in the system
        /// 
        /// </summary>
        ACCESS_DENIED_TIME_SCHEDULE,

        /// <summary>
        /// This event is reported when an access request was denied because the door was locked, it was locked because a Lock Command entered the controller via the bus or the standalone controller local input locked by a macro
        /// 
        /// </summary>
        ACCESS_DENIED_LOCKED,

        /// <summary>
        /// This event is reported when an access request was denied because the card is not in the database for the reader or that location in the system
        /// 
        /// </summary>
        ACCESS_DENIED_CARD,

        /// <summary>
        /// This event is reported when an access request was denied because the facility code was wrong
        /// 
        /// </summary>
        ACCESS_DENIED_FACILITY,

        /// <summary>
        /// This event is reported when an access request was denied because the card is in the database but its current location does not agree with where it is being used, For example, if the card was being used to exit on an EXIT reader and its current location in the system was NOT INSIDE you would get a DENIED-PASSBACK event
        /// 
        /// </summary>
        ACCESS_DENIED_PASSBACK,

        /// <summary>
        /// This event is reported when an access request was denied because the issue code does not agree with the software, card or keypad PIN code issue code, was entered and did not match any valid issue code in the database, or an invalid time zone had been assigned to an issue level
        /// 
        /// </summary>
        ACCESS_DENIED_ISSUE_CODE,

        /// <summary>
        /// This event is reported when an access request was denied because the card was either not in the database or invalid. For example, if the user forgot their PIN and entered the card id and then entered the software PIN this event would be reported . Another cause for this event would occur when leading edge and trailing edge debounce parameters might have been enabled and not reported
        /// 
        /// </summary>
        ACCESS_DENIED_INVALID,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the card has been deactivated 
        /// </summary>
        ACCESS_DENIED_DEACTIVATED,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the access code had not yet become activated, for a Trial Card or a Card with an Activation Date 
        /// </summary>
        ACCESS_DENIED_ACTIVATION_DATE,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the access code was expired, for a Trial Card or a Card with an Expiration Date
        /// 
        /// </summary>
        ACCESS_DENIED_EXPIRATION_DATE,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the card was not presented twice
        /// 
        /// </summary>
        ACCESS_DENIED_2ND_CARD,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the user failed the occupancy limits
        /// 
        /// </summary>
        ACCESS_DENIED_OCCUPANCY,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the Area that the reader was in had not been activated
        /// 
        /// </summary>
        ACCESS_DENIED_AREA_NOT_ENABLED,

        /// <summary>
        /// This event is reported when an access request had a valid card code but the use limit had been attained and the card had no more uses left
        /// 
        /// </summary>
        ACCESS_DENIED_USE_LIMIT,

        /// <summary>
        /// This event is reported when an access request was denied because the Reader Mode of operation (RM-CoE) was in a Card and PIN mode of operation, yet there are no PIN numbers entered as yet for the card, a PIN has to be entered into the database, or the card is not in the database
        /// 
        /// </summary>
        ACCESS_DENIED_PIN,

        /// <summary>
        /// This event is reported when an access request has a valid card code, but the credential attribute "Access By Duress" is set "YES" and this reader is not configured for "Accept Duress" at this reader.
        /// 
        /// </summary>
        ACCESS_DENIED_DURESS,

        /// <summary>
        /// This event is reported when read on a reader who accepts unauthorized assets
        /// 
        /// </summary>
        ACCESS_DENIED_UNAUTHORIZED_ASSETS,

        /// <summary>
        /// This event occurs when the biometric device verification did not match with the encoded template
        /// 
        /// </summary>
        ACCESS_DENIED_BIOMETRIC_VERIFICATION_ERROR,

        /// <summary>
        /// This event occurs when no biometric record (template) in the biometric device matches the current user
        /// 
        /// </summary>
        ACCESS_DENIED_NO_BIOMETRIC_RECORD,

        /// <summary>
        /// This event occurs when no biometric device was detected
        /// 
        /// </summary>
        ACCESS_DENIED_NO_BIOMETRIC_DEVICE,

        /// <summary>
        /// This event is reported when access was granted to someone at a controlled door while the door was in the Office First mode and before the One Or Two presentation window had elapsed and the door had closed. Office First Mode reports that the relay lock output has been activated or deactivated for the configured lock Schedule
        /// 
        /// </summary>
        ACCESS_GRANTED_OFFICE_FIRST_DOOR_UNLOCKED,

        /// <summary>
        /// This event is reported when access was granted to someone at a controlled door while the door was in the Office First mode and the One Or Two presentation window had elapsed and the door has closed. The Office First Mode changed back to normal secured operations
        /// 
        /// </summary>
        ACCESS_GRANTED_OFFICE_FIRST_DOOR_LOCKED,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_DISABLED,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_UNLOCKED,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_LOCKED,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_FACILITY_CODE,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_CARD_ONLY,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_PIN_ONLY,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_CARD_AND_PIN,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_CARD_OR_PIN,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_OFFICE_FIRST,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_BLOCKED,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_EMERGENCY_LOCK,

        /// <summary>
        /// This event is reported when a Reader Mode had changed its temporary setting by an override input, scheduled holiday, scheduled time trigger, a command from the bus or software, or a setting made by a macro
        /// 
        /// </summary>
        READER_MODE_EMERGENCY_UNLOCK,

        #endregion
    }

    /// <summary>
    /// Bit flags that can be combined. ALL = 0x1FF is the OR of every single bit from ERROR through
    /// NETWORK, so any new level needs both the next free bit (0x200) and an update to ALL.
    /// The names after ALL are the levels the drivers name, each on the bit of the level it means:
    /// ERROR also carries the warnings and the drivers' minimal/normal tier (the default setting 1),
    /// INFO2 the debug/trace/verbose detail, PERFORMANCE the timings, PERFORMANCE2 the queue
    /// tracing, EVENT the received events, NETWORK the traffic; ALL-level lines need every bit.
    /// </summary>
    [Flags]
    [Serializable]
    public enum ISLoggingLevel
    {
        NONE = 0x00000000,
        ERROR = 0x00000001,
        CRITICAL = 0x00000002,
        INFO = 0x00000004,
        PERFORMANCE = 0x00000008,
        EVENT = 0x00000010,
        PERFORMANCE2 = 0x00000020,
        EVENT2 = 0x00000040,
        INFO2 = 0x00000080,
        NETWORK = 0x00000100,
        ALL = 0x000001FF,

        Errors = ERROR, Exception = ERROR, Exceptions = ERROR, LogError = ERROR, LOGGING_ERR = ERROR,
        ERROR_ALL = ERROR, Caution = ERROR, WARN = ERROR, Warning = ERROR, LOGGING_WRN = ERROR,
        ISLOG_WARN = ERROR, Normal_Error_Warning = ERROR, Normal = ERROR, Minimal = ERROR, Terse = ERROR,
        Standard = ERROR, Basic = ERROR, Simple = ERROR, Low = ERROR, Level1 = ERROR, Logging_Enabled = ERROR,
        Fatal = CRITICAL, MAJOR = CRITICAL, Mustinform = CRITICAL,
        Inform = INFO, Informational = INFO, INFOMATION = INFO, LOGGING_MSG = INFO, ISMinor = INFO,
        DEBUG = INFO2, TRACE = INFO2, VERBOSE = INFO2, Detailed = INFO2, ISDetail = INFO2, DebugBasic = INFO2,
        DebugDetailed = INFO2, Debug3 = INFO2, ISDebug = INFO2, LOGGING_DBG = INFO2, ISVerbose = INFO2,
        Diag = INFO2, Full = INFO2, Dump = INFO2, VerboseHidden = INFO2, VeryVerbose = INFO2, Extreme = INFO2,
        Ultra = INFO2, ISDebugLongVerbose = INFO2, Level16 = INFO2,
        Profiling = PERFORMANCE, Timing = PERFORMANCE, MethodTime = PERFORMANCE,
        Queue = PERFORMANCE2, Dispatcher = PERFORMANCE2, ConnectionListener = PERFORMANCE2,
        COMMANDWATCHER = PERFORMANCE2, CommandQueue = PERFORMANCE2,
        Response = EVENT, RECEIVE = EVENT,
        Communication = NETWORK, TRAFFIC = NETWORK, Transaction = NETWORK,
        ISLOG_ALL = ALL, ISSuppressed = ALL
    }

    /// <summary>
    /// Kinds of addressable point, with explicit values 0 to 3.
    /// </summary>
    public enum ISPoint
    {
        Controller = 0x00000000,
        Reader = 0x00000001,
        Monitor = 0x00000002,
        Control = 0x00000003,
        Doors = 0x00000004,
        Site = 0x00000005,
        Camera = 0x00000006,
        Device = 0x00000007,
        None = 0x00000008,
        INVALID = 0x00000009,
        NOTAPPLICABLE = None
    }

    /// <summary>
    /// Values are implicit and follow declaration order, so new modes belong before Default or
    /// after it only with care. Reordering them changes every later number.
    /// </summary>
    public enum ISReaderMode
    {
        Disabled,
        DisabledPlus,
        Unlocked,
        Locked,
        Facility,
        Card_Only,
        CardRaw_Only,
        PIN,
        CardRaw_And_PIN,
        CardAndPIN,
        CardRaw_Or_PIN,
        CardOrPIN,
        First_Person_In,
        PrimaryCredential,
        Primary_Then_Secondary,
        Primary_Or_Secondary,
        Primary_And_Secondary,
        Default,                // ACSServer ONLY: DO NOT USE IN ISSystem

        // Appended after Default: modes the drivers name that none of the above holds.
        CardOnlyVIP,
        CardAndPINorCardorVIP,
        MomentaryUnlock,
        CardAndPINorCard,
        CardAndPINorPINOnly,
        Card_and_PIN_and_VIP,
        Card_or_Number,
        Card_and_PIN_or_Facility_Code,
        Card_or_Raw_Number,
        Card_or_Number_or_Pin,
        CardPlusFacility,
        ReadAllCredentials,

        // Other names for the modes above (017, 021 legacy and current firmware, 029).
        DisabledMode = Disabled,
        Disabled_DoorLocked = Disabled,
        DisabledPlusMode = DisabledPlus,
        Unlock = Unlocked,
        Free_Access = Unlocked,
        UnlockedMode = Unlocked,
        LockedMode = Locked,
        FacilityCode = Facility,
        FacilityCode_only = Facility,
        FacilityCodeMode = Facility,
        CardOnly = Card_Only,
        CardOnlyMode = Card_Only,
        ReadCard = Card_Only,
        CardRawOnly = CardRaw_Only,
        PINOnly = PIN,
        PIN_only = PIN,
        PinOnlyMode = PIN,
        ReadPin = PIN,
        SimplyPIN_PINOnly_NP = PIN,
        CardRawAndPIN = CardRaw_And_PIN,
        Card_and_PIN = CardAndPIN,
        CardAndPinMode = CardAndPIN,
        CardAndPIN_NP = CardAndPIN,
        Card_or_PIN = CardOrPIN,
        CardOrPinMode = CardOrPIN,
        ReadCardOrPin = CardOrPIN,
        Card_only_and_VIP = CardOnlyVIP,
        UnlockedOnFirstCard = First_Person_In
    }
    /// <summary>
    /// Supported video system back ends. Unknown was the last member; the back ends 011 names follow it.
    /// </summary>
    public enum VideoServerType
    {
        AxisCameraStation,
        AxisA8004,
        Bosch,
        ExacqVision,
        HIKVision,
        IPCamera,
        Milestone,
        NetworkOptix,
        ONSSI,
        Symphony,
        IVMS,
        Vicon,
        VideoInsight,
        Unknown,
        Pelco,
        Dedicated,
        Dallmeier,
        Avigilon,
        Genetec,
        Proto,
        Exacq = ExacqVision
    }
}
