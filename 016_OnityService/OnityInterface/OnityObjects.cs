/*
 * Declares the enums and plain data holders the lock service fills in: lock settings, users,
 * automatic mode changes, time schedules, holidays, card formats, PDAOperator records, WAP
 * configuration and badges. Only OnityAutomaticLockMode has behavior, an ordering by start time;
 * every other type holds public fields or properties with no checks.
 */
using System;
using System.Collections.Generic;

// Data classes and enums of the lock interface, with the members 016_OnityService sets.
namespace OnityInterface
{
    /// <summary>
    /// Enum members take their values by position from 0, so inserting or reordering members
    /// changes the number of every member after them.
    /// </summary>
    public enum OnityDateFormat { European, MMDDYY, mm_dd_yyyy }
    public enum LockMode { InOut, Egress, Access, Closed, Office, Privacy, FailSecure, Blocked, ExitUnlocked, IntelligentAccess, FacilityCodeOnly, CardOnly, ClosedOffice, UnlockedExit }
    public enum ParityType { Even, Odd, parity_true, parity_none }
    public enum ACFFormatType { Bit, Tlecomm, format_acf, format_integra }
    public enum SCFFormatType { CheckIn, ADA, AccessControl, Blocked, format_magstripe, format_scf_4, format_scf_8, format_scf_16 }
    /// <summary>
    /// EventID follows the same positional numbering: WAP_COMM_FAILURE is 0 and WAP_COMM_RESTORED
    /// is 1.
    /// </summary>
    public enum EventID
    {
        WAP_COMM_FAILURE, WAP_COMM_RESTORED, FORCED_ENTRY, DOOR_CLOSED, PSUP_RECOVERY, MANUAL_PSDOWN_RECOVERY, LOCK_LOCKDOWN,
        LOCK_LOCKDOWN_RECOVERY, OFFICE_MODE_BEGIN, BLOCKED_MODE_BEGIN, INTERCEPTS_RESET, CNR_REQ, UNLOCK_CMD, NORMAL_MODE_BEGIN,
        LOCK_MODE_BEGIN, UNLOCK_MODE_BEGIN, LOCK_CMD, ACCESS_GRANTED, ACCESS_GRANTED_OVERRIDE, ACCESS_DENIED_INVALID_CRC,
        UnknownCard, FirstCardIn, RoomOccupied, BasementOpen, ExitClose, EnterClose, BarricadeClosed, DoorForcedCleared,
        HVACStartStop, TakeItemPass, DoorAjar, CardUpdate, LowBattery, TheftAlarm, DoorForced, ToggleOpened,
        RoomWatchNotification, LockOpened, DeadBoltExtended, DeadBoltRetracted
    }

    public class LockSettings
    {
        public byte badgeLength, issueCodeLength, issueCodeLookAhead, wapChannelID, radioPower;
        public OnityDateFormat dateFormat;
        public uint authorization, hostWaitTime, lockRetryCount, lockTimeout, LMSRetryCount, LMSTimeout, enableDST;
        /// <summary>
        /// lockName starts empty, not null.
        /// </summary>
        public string lockName = "";
        public uint standardOpenTime, doorHeldOpenTime, doorHeldOpenAlarmTime, extendedOpenTime, extendedDoorHeldOpen, heartbeatRate, relockTimer;
        public bool enableDoorHeldAlarm, enableKeypad, enableOfficeMode, enableBlockedMode, enableBuzzer, enableLatchMonitor,
            enableDoorSensor, cardPrecedence, frequencyAgility, enableAFCExit, enableAFCEntry, enableAFCRelock, deadboltEndAFC;
        /// <summary>
        /// The list starts empty, so callers can add events without creating it first.
        /// </summary>
        public List<EventID> priorityEvents = new List<EventID>();
    }

    public class OnityUser
    {
        public ulong badgeID;
        public uint issueCode;
        public uint timeScheduleID;
        public OnityDateFormat dateFormat;
        public bool lockOwner, blockingOverride, ADA;
    }

    /// <summary>One mode change at a time of day; sorted by start time.</summary>
    public class OnityAutomaticLockMode : IComparable<OnityAutomaticLockMode>, IComparable
    {
        public byte startHours, startMinutes;
        public bool monday, tuesday, wedensday, thursday, friday, saturday, sunday, holiday;
        public LockMode mode;
        /// <summary>
        /// Ordering uses minutes since midnight: 7:30 is 450 and 18:05 is 1085, so 7:30 sorts
        /// first. Day flags and mode are ignored, so two entries at the same time compare equal and
        /// their order after a sort is not fixed.
        /// </summary>
        public int CompareTo(OnityAutomaticLockMode o) => (startHours * 60 + startMinutes).CompareTo(o.startHours * 60 + o.startMinutes);
        /// <summary>
        /// The non-generic overload casts, so comparing with an object of another type throws
        /// InvalidCastException.
        /// </summary>
        public int CompareTo(object o) => CompareTo((OnityAutomaticLockMode)o);
    }

    public class TimeInterval
    {
        public uint startTime, endTime;
        public bool monday, tuesday, wedensday, thursday, friday, saturday, sunday, holiday;
    }

    public class TimeSchedule
    {
        public uint index;
        /// <summary>
        /// All five intervals start as objects, so every schedule has them even when some go
        /// unused.
        /// </summary>
        public TimeInterval interval1 = new TimeInterval(), interval2 = new TimeInterval(), interval3 = new TimeInterval(),
            interval4 = new TimeInterval(), interval5 = new TimeInterval();
    }

    public class Holiday { public DateTime startDate, endDate; }

    public class ACFFormat
    {
        public ParityType parType;
        public ACFFormatType acfType;
        public byte priority, facilityCodeStartIndex, facilityCodeNumBits, cardNumberStartIndex, cardNumberNumBits;
        public ushort totalBitCount, evenParityInfo, oddParityInfo;
        public uint facilityCode;
    }

    public class SCFFormat { public byte priorityNum; public SCFFormatType formatType; }

    public class PDAOperator
    {
        public uint operatorID;
        public string operatorName, operatorLogin, operatorPassword;
        public bool canInitialize, canOpen, canPowerUp, canReadDiagnostics, canReadLockAudits, canUpdate, canChangeMode,
            canUpdateFirmware, canUploadPDAAudits, canUploadLockAudits, canViewLockAudits, canViewPDAAudits, canWLMDiagnostics;
    }

    public class WAPConfig
    {
        public uint updatedWAPID { get; set; }
        public uint siteID { get; set; }
        public uint heartbeatSec { get; set; }
        public uint missedBeats, channelID, outputPower;
        public bool freqAgile;
        /// <summary>Lock id to its heartbeat in seconds.</summary>
        public Dictionary<uint, uint> locks = new Dictionary<uint, uint>();
    }
}

namespace OnityInterface.Objects
{
    public class IntegraBadge
    {
        /// <summary>
        /// IntegraEncoder.WriteCard sends a badge of this type, formatted by WAPManager.Fields, as
        /// one CARD line on the serial port.
        /// </summary>
        public ulong BadgeID;
        public uint SequenceID, TimeSchedule;
        public DateTime ExpirationDate, ActivationDate;
        public bool Owner, ADA;
    }
}
