/*
 * Defines the shared codes and data shapes for access-control setup: day flags, trigger command,
 * source and transaction codes, and reader, relay, macro-action and supervision enums, plus
 * schedule, holiday, trigger and procedure classes. Many enums give one numeric code several
 * names, so names from several drivers map onto a single value. Because aliases share a value,
 * converting such a value to text can return any of its names, and a switch cannot have two
 * aliases as separate case labels. A TimeSchedule holds TimeIntervals and counts as valid once any
 * interval is. A Trigger names a Procedure by ProcedureId, and each ProcedureAction in that
 * procedure carries a MacroActionType.
 */
using System;
using System.Linq;

namespace UCommon.AccessControl
{
    /// <summary>
    /// Flags: weekdays use bits 0 to 6 (0x0001 to 0x0040) and holidays use bits 8 to 15 (0x0100 to
    /// 0x8000); no member uses bit 7 (0x0080). For example, Monday|Friday = 0x0022 and
    /// Saturday|Holiday1 = 0x0140. TimeInterval names the same fifteen days as separate bools.
    /// </summary>
    [System.Flags]
    public enum IntervalDateEnum : int
    {       
        Sunday = 0x0001, 
        Monday = 0x0002,        
        Tuesday = 0x0004, 
        Wedensday = 0x0008,  
        Thursday = 0x0010,   
        Friday = 0x0020,        
        Saturday = 0x0040,
        Holiday1 = 0x0100, 
        Holiday2 = 0x0200,   
        Holiday3 = 0x0400,   
        Holiday4 = 0x0800,   
        Holiday5 = 0x1000,   
        Holiday6 = 0x2000,   
        Holiday7 = 0x4000,   
        Holiday8 = 0x8000,
    }
    /// <summary>
    /// Codes run 0x00 to 0x09 with no gaps. Execute and Resume each come in a plain _0 form and in
    /// _256, _512 and _1024 forms.
    /// </summary>
    public enum TriggerCommand : int
    {       
        Delete = 0x00,  
        Abort = 0x01,        
        Execute_0 = 0x02,       
        Resume_0 = 0x03,        
        Execute_256 = 0x04,  
        Execute_512 = 0x05,  
        Execute_1024 = 0x06, 
        Resume_256 = 0x07,   
        Resume_512 = 0x08,   
        Resume_1024 = 0x09
    }
    
    /// <summary>
    /// The source codes run from 0x00 to 0x18 with no member for 0x0C. UNKNOWN (0xFF) is the
    /// initial Trigger.TrigSource.
    /// </summary>
    public enum TriggerSource : int
    {       
        tranSrcScpDiag = 0x00,       
        tranSrcScpCom = 0x01,        
        tranSrcScpLcl = 0x02,       
        tranSrcSioDiag = 0x03,       
        tranSrcSioCom = 0x04,        
        tranSrcSioTmpr = 0x05,
        tranSrcSioPwr = 0x06,        
        tranSrcMP = 0x07,
        tranSrcCP = 0x08,
        tranSrcACR = 0x09,
        tranSrcAcrTmpr = 0x0A,
        tranSrcAcrDoor = 0x0B,       
        tranSrcAcrRex0 = 0x0D,       
        tranSrcAcrRex1 = 0x0E,       
        tranSrcTimeZone = 0x0F,      
        tranSrcProcedure = 0x10,    
        tranSrcTrigger = 0x11,       
        tranSrcTrigVar = 0x12,       
        tranSrcMPG = 0x13,  
        tranSrcArea = 0x14,  
        tranSrcAcrTmprAlt = 0x15,    
        tranSrcIPS = 0x16,   
        tranSrcSioEmg = 0x17,
        tranSrcLoginService = 0x18,
        UNKNOWN = 0xFF,
        // Names the Z9 controller uses for the sources above (SCP = controller, SIO = expansion board,
        // ACR = reader, MP = monitor point).
        Controller = tranSrcScpLcl,
        ExpansionBoard = tranSrcSioCom,
        PowerSupply = tranSrcSioPwr,
        Supervisory = tranSrcSioTmpr,
        Door = tranSrcAcrDoor,
        ValidCard = tranSrcACR,
        PartitionArm = tranSrcArea,
        TimeZone = tranSrcTimeZone,
        Sensor = tranSrcMP,
        /// <summary>
        /// 0x100 is above UNKNOWN (0xFF), so it does not fit in one byte and matches none of the
        /// source codes above.
        /// </summary>
        BadCard = 0x100,
    }
    /// <summary>
    /// There is no member for 0, so default(TriggerTransactionType) has no name; Trigger sets
    /// TransType to UNKNOWN (0xFF) instead. Codes 0x1C, 0x1E, 0x1F, 0x23, 0x24, 0x27 to 0x34, 0x37
    /// to 0x3F and 0x42 to 0x44 have no member.
    /// </summary>
    public enum TriggerTransactionType : int
    {       
        tranTypeSys = 0x01,   
        tranTypeSioComm = 0x02, 
        tranTypeCardBin = 0x03,  
        tranTypeCardBcd = 0x04, 
        tranTypeCardFull = 0x05, 
        tranTypeCardID = 0x06,   
        tranTypeCoS = 0x07,    
        tranTypeREX = 0x08,    
        tranTypeCoSDoor = 0x09,  
        tranTypeProcedure = 0x0A,
        tranTypeUserCmnd = 0x0B,  
        tranTypeActivate = 0x0C,
        tranTypeAcr = 0x0D,    
        tranTypeMpg = 0x0E,    
        tranTypeArea = 0x0F,   
        tranTypeAsset = 0x10,  
        tranTypeBio1 = 0x11,  
        tranTypeUserCmndX = 0x12, 
        tranTypeUseLimit = 0x13,  
        tranTypeWebActivity = 0x14, 
        tranTypeDblCardFull = 0x15,
        tranTypeDblCardID = 0x16,  
        tranTypeMpgIps = 0x17, 
        tranTypeOperatingMode = 0x18,  
        tranTypeOAL = 0x19,    
        tranTypeCoSElevator = 0x1A, 
        tranTypeFileDownloadStatus = 0x1B, 
        tranTypeCoSElevatorAccess = 0x1D,
        tranTypeAssetI64 = 0x20, 
        tranTypeBio1I64 = 0x21,
        tranTypeBioExt = 0x22,
        tranTypeI64CardFull = 0x25,
        tranTypeI64CardID = 0x26, 
        tranTypeI64CardFullIc32 = 0x35,
        tranTypeI64CardIDAAM = 0x36, 
        tranTypeAcrExtFeatureStls = 0x40,   
        tranTypeAcrExtFeatureCoS = 0x41, 
        tranTypeI64CardFullAAM = 0x45,
        UNKNOWN = 0xFF,
        // Names the Z9 controller uses.
        AcrMode = tranTypeAcr,
        Door = tranTypeCoSDoor,
        AcrAccess = tranTypeCardFull,
        /// <summary>
        /// Like TriggerSource.BadCard, 0x100 lies above every byte-sized code in this enum.
        /// </summary>
        AcrBroken = 0x100,
    }

    /// <summary>
    /// The base modes run 0x00 to 0x17 with no gaps. Later names mostly alias them; the only new
    /// codes are 0x18 to 0x1B, 0x40, 0x41 and 0x50 to 0x56. For example, Lockdown, LOCK, FREEZE and
    /// TEMP_LOCK all equal Locked (0x03), so a switch can handle them only once.
    /// </summary>
    public enum ReaderMode : int
    {       
        Disabled = 0x00,      
        DisabledPlus = 0x01,        
        Unlocked = 0x02,        
        Locked = 0x03,        
        Facility = 0x04,       
        Card_Only = 0x05,        
        CardRaw_Only = 0x06,     
        PIN = 0x07,        
        CardRaw_And_PIN = 0x08,  
        CardAndPIN = 0x09,       
        CardRaw_Or_PIN = 0x0A,   
        CardOrPIN = 0x0B,        
        First_Person_In = 0x0C,  
        PrimaryCredential = 0x0D,  
        Primary_Then_Secondary = 0x0E,  
        Primary_Or_Secondary = 0x0F,  
        Primary_And_Secondary = 0x10, 
        Rex_Only = 0x11,         
        Momentary = 0x12,     
        Panic_On = 0x13,     
        Panic_Off = 0x14,       
        /// <summary>
        /// 0x015 is hex 0x15 (21); the leading zero changes nothing.
        /// </summary>
        Face = 0x015,          
        Face_And_Card = 0x16,     
        /// <summary>
        /// DecodeReaderMode returns Default (0x17) for any unmatched code. It is also the initial
        /// Reader.OfflineReaderMode.
        /// </summary>
        Default = 0x17,
        NoAccess = Disabled,
        Unlock = Unlocked,
        Lockdown = Locked,
        Card = Card_Only,
        Card_PIN = CardAndPIN,
        FirstCard = First_Person_In,
        FirstCardUnlock = 0x18,
        Toggle = 0x19,
        AccessGranted = 0x1A,
        AccessDenied = 0x1B,
        Open = Momentary,
        // Names the door service router driver (AssaDSR) uses.
        UNKNOWN = 0xFF,
        LOCK = Locked,
        ACCESS1_MODE = PrimaryCredential,
        OR_MODE = Primary_Or_Secondary,
        AND_MODE = Primary_Then_Secondary,
        TWO_READER_UNLOCK_MODE = Primary_And_Secondary,
        FIRST_PERSON_THROUGH = First_Person_In,
        FIRST_IN = First_Person_In,
        UNLOCKONCE = Momentary,
        SECURE = 0x40,
        BADGE_READ_ONLY = 0x41,
        FREEZE = Locked,
        ACCESS = Card_Only,
        TEMP_UNLOCK = Unlocked,
        TEMP_LOCK = Locked,
        // Names the Axis driver uses: IS2000 reader-mode codes (AxisDriver) and the panel modes they select (AxisController).
        Undefined = UNKNOWN,
        UnlockedNormal = Unlocked,
        /// <summary>
        /// UnlockedNormal and UnlockedExtended both equal Unlocked (0x02), so once a value is
        /// stored the two cannot be told apart.
        /// </summary>
        UnlockedExtended = Unlocked,
        FacilityCode1 = Facility,
        SiteCode = Facility,
        /// <summary>
        /// CardOnly resolves to CardRaw_Only (0x06), while Card resolves to Card_Only (0x05).
        /// Likewise, CARD_RAW_AND_PIN resolves to CardAndPIN (0x09), not CardRaw_And_PIN (0x08).
        /// </summary>
        CardOnly = CardRaw_Only,
        CardPlusPIN = CardAndPIN,
        DualCredentialOnly = Primary_And_Secondary,
        MomentaryUnlockNormal = Momentary,
        DIR_TO_READER = Momentary,
        CARD_RAW = CardRaw_Only,
        CARD_RAW_AND_PIN = CardAndPIN,
        CARD_RAW_OR_PIN = CardOrPIN,
        FACILITY_CODE = Facility,
        DOOR_PROPEXIT = Rex_Only,
        KEYPAD_ONLY = 0x50,
        KEYPAD_ONLY_OR_VIP = 0x51,
        CARD_WITH_VIP_OVERRIDE = 0x52,
        CARD_WITH_VIP_OVERRIDE_AND_PIN = 0x53,
        // Names the Z9 controllers use: door modes they convert from the IS2000 reader modes.
        CardMore = CardAndPIN,
        CardThenPin = CardAndPIN,
        SinglePinOnly = PIN,
        PinOnly = PIN,
        Denied = Disabled,
        CardAndFacilityCode = Facility,
        PinThenCard = 0x54,
        FreeAccess = 0x55,
        DOOR_TIMED = 0x56,
    }
    /// <summary>
    /// There are only two distinct values, 0 and 1; every later name aliases one of them.
    /// </summary>
    public enum ReaderInterfaceType
    {
        Wiegand = 0,
        OSDP = 1,
        // Names the Axis driver uses (RS-485 half duplex is the OSDP line).
        RS485HD = OSDP,
        RS485_HALF = OSDP,
        RS485HD_READER = OSDP,
        // Names the Z9 controllers use.
        HID = Wiegand,
        RS485Standard = OSDP,
    }
    /// <summary>
    /// Unknown is 0 and the next four members take 1 to 4 implicitly. The aliases below add no new
    /// codes.
    /// </summary>
    public enum RelayMode : int
    {       
        Unknown = 0,       
        On,       
        Off,        
        Momentary,        
        Repeating,
        // Names the Z9 controller uses, by the action each sends: STRIKE energises (on), OVERRIDE_ON
        // de-energises (off), PULSE pulses for the output's pulse time.
        STRIKE = On,
        OVERRIDE_ON = Off,
        PULSE = Momentary,
    }
    /// <summary>
    /// Codes below 0x100 leave 0x0C, 0x15, 0x16, 0x1A, 0x1D, 0x1E, 0x20 and 0x22 to 0x7D unused.
    /// Inside this enum, ReaderMode names the member 0x03, not the ReaderMode type, so code outside
    /// must write MacroActionType.ReaderMode.
    /// </summary>
    public enum MacroActionType : int
    {       
        ClearAction = 0x00,             
        MonitorPointMask = 0x01,         
        ControlPointCommand = 0x02,  
        ReaderMode = 0x03,        
        ForcedOpenMask = 0x04,      
        HeldOpenMask = 0x05,       
        MomentaryUnlock = 0x06,    
        MacroControl = 0x07,       
        TriggerVariable = 0x08,     
        Schedule = 0x09,            
        ReaderLedControl = 0x0A, 
        Antipassback = 0x0B,    
        HexCharacterOutput = 0x0D,   
        MonitorPointGroup = 0x0E, 
        MaskCount = 0x0F,          
        ActivePoint = 0x10,          
        AccessAreaConfig = 0x11, 
        WaitTurnstile = 0x12,
        ReaderLed = 0x13,
        TextOutput = 0x14,     
        IPSControl = 0x17,         
        TempACRMode = 0x18,      
        HostCardRead = 0x19,   
        OperatingMode = 0x1B,      
        SimulatedKeypress = 0x1C,  
        DelayMS = 0x7E,    
        DelayS = 0x7F,
        ExeucteDOSCommandFile = 0x1F,
        SendEmail = 0x21,
        // Names the Z9 controller uses for the IS2000 macro codes above; the rest are its own steps, which
        // no IS2000 code carries (0x100 and up).
        WriteOut = ControlPointCommand,
        /// <summary>
        /// Delay aliases DelayS (0x7F), not DelayMS (0x7E).
        /// </summary>
        Delay = DelayS,
        ReadInput = MonitorPointMask,
        PartitionDisarm = MomentaryUnlock,
        Door = ReaderMode,
        SetVariable = TriggerVariable,
        RunTrigger = MacroControl,
        Accelerate = 0x100,
        PartitionArm = 0x101,
        Comment = 0x102,
        PartitionBypass = 0x103,
        UpdateAccessLevel = 0x104,
        Stop = 0x105,
        Start = 0x106,
        UpdateDeviceLabel = 0x107,
        SendEvent = 0x108,
        SendApiMessage = 0x109,
        SendPdf = 0x10A,
        Remote = 0x10B,
    }
    /// <summary>
    /// The first four members take 0 to 3 implicitly. NormallyClosed (0) is therefore what an unset
    /// SupervisionType, such as a new Output.Supervision, holds.
    /// </summary>
    public enum SupervisionType
    {
        NormallyClosed,
        NormallyOpen,
        NormallyClosed1k_2k,
        NormallyOpen1k_2k,
        // Names the Axis driver uses.
        NORMAL_CLOSED = NormallyClosed,
        NORMAL_OPEN = NormallyOpen,
        SPST = NormallyClosed,
        SPST_NO = NormallyOpen,
        /// <summary>
        /// NONE = 4 sits just past the implicit 0 to 3, and Both = 5 follows it, so neither
        /// collides with an earlier member.
        /// </summary>
        NONE = 4,
        // Names the Z9 controllers use (double-balanced = end-of-line resistor supervision).
        NormalClosed = NormallyClosed,
        NormalClose = NormallyClosed,
        NC = NormallyClosed,
        NormalOpen = NormallyOpen,
        NO = NormallyOpen,
        DoubleBalancedSeries = NormallyClosed1k_2k,
        DoubleBalancedParallel = NormallyOpen1k_2k,
        Both = 5,
    }
    /// <summary>
    /// StartDate and EndDate start at DateTime.MinValue. NumberOfDays is a separate stored value
    /// and is not computed from the two dates here.
    /// </summary>
    public class SubtractiveHoliday
    {
        public int HolildayID { get; set; }
        public string Name { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public DateTime StartDate { get; set; } = DateTime.MinValue;
        public DateTime EndDate { get; set; } = DateTime.MinValue;
        public int NumberOfDays { get; set; }
        public System.Collections.Generic.List<TimeInterval> Intervals { get; set; } = new System.Collections.Generic.List<TimeInterval>();
    }
    public class SubtractiveSchedule
    {
        public int ScheduleID { get; set; }
        public System.Collections.Generic.List<SubtractiveHoliday> Holidays { get; set; } = new System.Collections.Generic.List<SubtractiveHoliday>();
    }
    /// <summary>
    /// StartTime and StopTime are plain ints compared as numbers; the two validity checks below
    /// differ only in whether holiday flags count.
    /// </summary>
    public class TimeInterval
    {
        public int IntervalID { get; set; }
        public int StartTime { get; set; }
        public int StopTime { get; set; }

        public bool Monday { get; set; }
        public bool Tuesday { get; set; }
        public bool Wedensday { get; set; }
        public bool Thursday { get; set; }
        public bool Friday { get; set; }
        public bool Saturday { get; set; }
        public bool Sunday { get; set; }
        public bool Holiday1 { get; set; }
        public bool Holiday2 { get; set; }
        public bool Holiday3 { get; set; }
        public bool Holiday4 { get; set; }
        public bool Holiday5 { get; set; }
        public bool Holiday6 { get; set; }
        public bool Holiday7 { get; set; }
        public bool Holiday8 { get; set; }
        /// <summary>
        /// Returns true only when StartTime &lt; StopTime, StopTime is nonzero, and at least one of
        /// the fifteen day flags is set. For example, 0 to 100 with only Holiday3 passes, and 100
        /// to 50 fails. A start of -5 with a stop of 0 passes the first test but is rejected by
        /// StopTime != 0.
        /// </summary>
        public bool IsValidInterval()
        {
            return (StartTime < StopTime &&
                    StopTime != 0 &&
                    (Monday || Tuesday || Wedensday || Thursday || Friday || Saturday ||
                     Sunday || Holiday1 || Holiday2 || Holiday3 || Holiday4 || Holiday5 || Holiday6 || Holiday7 || Holiday8));
        }
        /// <summary>
        /// Holiday flags are ignored here, so an interval with only Holiday flags set fails this
        /// check while passing IsValidInterval.
        /// </summary>
        public bool IsValidAssaInterval()
        {
            return (StartTime < StopTime &&
                    StopTime != 0 &&
                    (Monday || Tuesday || Wedensday || Thursday || Friday || Saturday || Sunday));
        }
    }
    public class TimeSchedule
    {
        public int ScheduleID { get; set; }
        public string Name { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public System.Collections.Generic.List<TimeInterval> Intervals { get; set; } 
        /// <summary>
        /// The constructor leaves Intervals empty rather than null. The public setter can still
        /// assign null, and IsValidSchedule would then throw ArgumentNullException from Any.
        /// </summary>
        public TimeSchedule()
        {
            Intervals = new System.Collections.Generic.List<TimeInterval>();
        }
   
        /// <summary>
        /// Returns true if any interval is valid, even if other intervals are invalid; an empty
        /// list gives false. A null element in the list throws NullReferenceException when it is
        /// reached.
        /// </summary>
        public bool IsValidSchedule()
        {
            return Intervals.Any(z => z.IsValidInterval());
        }
    }

    /// <summary>
    /// The ids start at -1 rather than 0, and TrigSource and TransType start at UNKNOWN. TVars and
    /// Args stay null until assigned.
    /// </summary>
    public class Trigger
    {
        public int TriggerId { get; set; } = -1;
        public int ProcedureId { get; set; } = -1;
        public TriggerSource TrigSource { get; set; } = TriggerSource.UNKNOWN;
        public int SourceId { get; set; } = -1;
        public TriggerTransactionType TransType { get; set; } = TriggerTransactionType.UNKNOWN;
        public int ScheduleId { get; set; } = -1;
        /// <summary>
        /// With no initialiser, a new Trigger carries TriggerCommand.Delete (0x00), the enum
        /// default.
        /// </summary>
        public TriggerCommand TrigCmd { get; set; }
        public long CodeMap { get; set; }
        public int[] TVars { get; set; }
        public int[] Args { get; set; }
    }

    /// <summary>
    /// ProcedureId starts at -1 and Actions starts as an empty list, never null at construction; a
    /// Trigger refers to a procedure through this id.
    /// </summary>
    public class Procedure
    {
        public int ProcedureId { get; set; } = -1;
        public System.Collections.Generic.List<ProcedureAction> Actions { get; set; } = new System.Collections.Generic.List<ProcedureAction>();
    }

    public class ProcedureAction
    {
        public MacroActionType Action { get; set; }
        /// <summary>
        /// Stays null until assigned.
        /// </summary>
        public string[] CommandParameters { get; set; }
    }
    

}
