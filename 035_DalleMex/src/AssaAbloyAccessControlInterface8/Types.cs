// Data types of the door service router's AccessControlInterface (svcutil shape, XmlSerializer): only the members the
// driver reads or sets. Elements are unqualified, as the router writes them.
using System;
using System.Xml.Serialization;

namespace DalleMex.AssaAbloyAccessControlInterface8
{
    /// <summary>
    /// Adds no members to the ManagementInterface fault type of the same name. Only its XML type
    /// namespace is declared here, and it is the router's namespace rather than the empty one that
    /// the other types in this file use.
    /// </summary>
    [XmlType(Namespace = "http://xml.assaabloy.com/dsr/2.0")]
    public class DoorServiceRouterException : AssaAbloyManagementInterface8.DoorServiceRouterException { }

    /// <summary>
    /// Common base of the router entities below. XmlSerializer writes the inherited id before the
    /// members of the derived class.
    /// </summary>
    [XmlType(Namespace = "")]
    public class Entity
    {
        public string id;
    }

    [XmlType(Namespace = "")]
    public class DsrUUID
    {
        /// <summary>
        /// [XmlText] makes the id the element's own text content, so the wire form is a single
        /// element with the id inside and no child element.
        /// </summary>
        [XmlText] public string requestId;
    }

    [XmlType(Namespace = "")]
    public class User : Entity
    {
        public string cardholderId;
        /// <summary>
        /// With [XmlElement] on an array, each item is written as its own credentials element
        /// directly under the user, with no wrapping list element. A null array writes none.
        /// </summary>
        [XmlElement("credentials")] public Credential[] credentials;
        [XmlElement("userFlags")] public UserFlag[] userFlags;
    }

    [XmlType(Namespace = "")]
    public class Credential
    {
        /// <summary>
        /// Enum members travel by name, such as MIFARE_CLASSIC_1_K. A name the enum lacks makes
        /// XmlSerializer fail the read of the whole message that carries it.
        /// </summary>
        public CredentialFormat format;
        public int ordinal;
        public CredentialValue value;
        public long facilityCode;
    }

    [XmlType(Namespace = "")]
    public class CredentialValue
    {
        /// <summary>
        /// Not serialized directly; intValueText below carries this value as text.
        /// </summary>
        [XmlIgnore] public System.Numerics.BigInteger intValue;
        /// <summary>
        /// Tells a real zero apart from an absent intValue. The intValueText setter sets this flag
        /// on read, and the getter checks it on write.
        /// </summary>
        [XmlIgnore] public bool intValueSpecified;

        /// <summary>intValue on the wire (xs:integer), present when intValueSpecified.</summary>
        [XmlElement("intValue")]
        public string intValueText
        {
            // Returning null when the flag is false makes XmlSerializer omit the intValue element
            // entirely.
            get { return intValueSpecified ? intValue.ToString() : null; }
            // Reading "12345" sets intValue to 12345 and the flag to true. A missing element never
            // calls this setter, so the flag keeps its default false. Text that is not an integer
            // makes BigInteger.Parse throw, which fails the deserialization. Digits beyond the
            // range of long are kept, since BigInteger has no fixed size.
            set { intValueSpecified = value != null; intValue = value == null ? 0 : System.Numerics.BigInteger.Parse(value); }
        }
        /// <summary>
        /// Nothing in this type requires exactly one of stringValue and intValue; both or neither
        /// may be present.
        /// </summary>
        public string stringValue;
    }

    [XmlType(Namespace = "")]
    public class Authorization : Entity
    {
        public string scheduleId;
        [XmlElement("authorizationType")] public AuthorizationType[] authorizationType;
        public int useCount;
        /// <summary>
        /// Follows XmlSerializer's Specified pattern. useCount is written only while this flag is
        /// true, and on read the flag becomes true when a useCount element arrives. Left false, a
        /// useCount of 0 is not sent at all.
        /// </summary>
        [XmlIgnore] public bool useCountSpecified;
        /// <summary>
        /// One accessPointId element per linked access point and one userId element per linked
        /// user, each a plain string.
        /// </summary>
        [XmlElement("accessPointId")] public string[] accessPointId;
        [XmlElement("userId")] public string[] userId;
    }

    [XmlType(Namespace = "")]
    public class Schedule : Entity
    {
        [XmlElement("dayPeriodIds")] public string[] dayPeriodIds;
        [XmlElement("dayExceptionGroupIds")] public string[] dayExceptionGroupIds;
    }

    [XmlType(Namespace = "")]
    public class DayPeriod : Entity
    {
        [XmlElement("weekDays")] public WeekDay[] weekDays;
        [XmlElement("timePeriods")] public TimePeriod[] timePeriods;
    }

    [XmlType(Namespace = "")]
    public class TimePeriod
    {
        /// <summary>
        /// start and end are each an hour-and-minute pair. Nothing here orders them or keeps the
        /// hours and minutes in range.
        /// </summary>
        public LocalTime start;
        public LocalTime end;
    }

    [XmlType(Namespace = "")]
    public class LocalTime
    {
        public int hour;
        public int minute;
    }

    [XmlType(Namespace = "")]
    public class LocalDate
    {
        /// <summary>
        /// Plain numbers with no validation; month and dayOfMonth are not checked against the
        /// calendar.
        /// </summary>
        public int year;
        public int month;
        public int dayOfMonth;
    }

    [XmlType(Namespace = "")]
    public class DayException : Entity
    {
        public LocalDate localDate;
        [XmlElement("timePeriods")] public TimePeriod[] timePeriods;
    }

    [XmlType(Namespace = "")]
    public class DayExceptionGroup : Entity
    {
        public string name;
        [XmlElement("dayExceptionIds")] public string[] dayExceptionIds;
    }

    [XmlType(Namespace = "")]
    public class AccessPointMode : Entity
    {
        public string scheduleId;
        public AccessPointModeType accessPointModeType;
        [XmlElement("accessPointIds")] public string[] accessPointIds;
    }

    [XmlType(Namespace = "")]
    public class LogEntry
    {
        public LogCode code;
        public LogFamily family;
        /// <summary>
        /// XmlSerializer maps this field to xs:dateTime text.
        /// </summary>
        public DateTime timeStamp;
        public LogOrigin origin;
        [XmlElement("logData")] public LogData[] logData;
    }

    [XmlType(Namespace = "")]
    public class LogOrigin
    {
        public string originId;
    }

    [XmlType(Namespace = "")]
    public class LogData
    {
        public string name;
        /// <summary>
        /// Reuses CredentialValue, so a log datum may carry an intValue, a stringValue or both,
        /// with the same presence handling as a credential's value.
        /// </summary>
        public CredentialValue value;
    }

    [XmlType(Namespace = "")]
    public class DeviceSpecificCommandType
    {
        public string commandName;
        /// <summary>
        /// Holds the payload as a raw XML element, so whatever markup a command needs passes
        /// through without a typed class.
        /// </summary>
        public System.Xml.XmlElement commandPayload;
    }

    /// <summary>
    /// After UNKNOWN, the members line up one for one, and in the same order, with AssaCardType.
    /// </summary>
    public enum CredentialFormat { UNKNOWN, CORPORATE_1000, CORPORATE_1000_48, DALLAS, HID_33_BIT_PROPRIETARY, HID_34_BIT_PROPRIETARY, MAGNETIC, MAGNETIC_TRACK_2, MIFARE_CLASSIC_1_K, MIFARE_CLASSIC_4_K, MIFARE_DESFIRE, MIFARE_ULTRALIGHT, PIN_CODE, PROX_H_10301, PROX_H_10302, PROX_H_10304, PROX_RAW, SID_0_CID_32, SID_0_CID_64, SID_32_CID_32, SOLID_DALLAS }
    public enum UserFlag { EXTENDED, SUSPENDED }
    public enum AuthorizationType { UAPM, ACCESS_OVERRIDE_DEADBOLT }
    public enum AccessPointModeType { UNLOCK, FIRST_PERSON_THROUGH, ACCESSMODE_PRIMARY, ACCESSMODE_PRIMARY_OR_SECONDARY, ACCESSMODE_PRIMARY_AND_SECONDARY, ACCESSMODE_PRIMARY_THEN_SECONDARY }
    public enum WeekDay { MONDAY, TUESDAY, WEDNESDAY, THURSDAY, FRIDAY, SATURDAY, SUNDAY }
    public enum LogFamily { GENERAL, ALARM }
    /// <summary>
    /// Only the names count on the wire, so reordering members changes no message. A code name this
    /// enum lacks makes the read of the message carrying it fail.
    /// </summary>
    public enum LogCode
    {
        PROPRIETARY,
        DOOR_FORCED,
        DOOR_HELD,
        DOOR_BOLTTHROWN,
        DOOR_BOLTRETRACTED,
        MODE_PROGRAMMING,
        MODE_LOCKOUT,
        MODE_LOCKOUT_TIMED,
        MODE_LOCKOUT_USER,
        MODE_RELOCK,
        MODE_EMERGENCY,
        MODE_PANIC,
        MODE_RESET,
        MODE_NORMAL,
        MODE_PASSAGE,
        MODE_PASSAGE_TIMED,
        MODE_PASSAGE_USER,
        MODE_LOCKED,
        MODE_LOCKED_TIMED,
        MODE_LOCKED_USER,
        MODE_SECURED,
        MODE_PANIC_END,
        BATTERY_DEPLETED,
        BATTERY_REPLACED,
        BATTERY_CRITICAL,
        BATTERY_WARN,
        BATTERY_CHECK_ERROR,
        USER_MODIFY,
        USER_REVOKE,
        USER_ADD,
        USER_BADTIME,
        USER_INVALID,
        USER_OK,
        ACCESS_DENIED,
        ACCESS_DENIED_INVALID_PIN,
        ACCESS_DENIED_SCHEDULE,
        ACCESS_DENIED_LOCKOUT,
        ACCESS_DENIED_BOLTED,
        ACCESS_DENIED_EXPIRED,
        ACCESS_DENIED_BUSY,
        ACCESS_DENIED_SUSPENDED,
        ACCESS_DENIED_PANIC,
        ACCESS_DENIED_PASSAGE,
        ACCESS_GRANTED,
        ACCESS_GRANTED_REMOTEUNLOCK,
        ACCESS_GRANTED_ONE_TIME_USER,
        ACCESS_GRANTED_NOTIFY,
        ACCESS_GRANTED_DEADBOLT_OVERRIDE,
        ACCESS_KEYOVERRIDE,
        ACCESS_INVALIDENTRY,
        AUTHORIZATION_SUCCESS_COMMUSER,
        AUTHORIZATION_DENY_COMMUSER,
        AUTHORIZATION_SUCCESS_MASTER,
        AUTHORIZATION_FAIL_MASTER,
        LOG_LOGCLEARED,
        LOG_LOGWRAPPED,
        FIRMWARE_UPDATE_ABORT,
        FIRMWARE_UPDATE_ERROR,
        FIRMWARE_UPDATE_TIMEOUT,
        FIRMWARE_UPDATE_SUCCESS,
        FIRMWARE_UPDATE_FAIL,
        DB_USERDB_RESET,
        DB_USERDB_RESET_USER,
        CLOCK_DATETIMESET,
        CLOCK_DSTFORWARD,
        CLOCK_DSTBACK,
        CLOCK_ERROR,
        CLOCK_RESET,
        NVRAM_CLEAR,
        NVRAM_OK,
        NVRAM_CLEAR_USER,
        NVRAM_LAYUT_CHANGED,
        NVRAM_CHECKSUM,
        HW_MORTISE_ERROR,
        HW_POWER_ERROR,
        HW_DPAC_ERROR,
        COMMUNICATION_ERROR,
        COMMUNICATION_TIMEOUT,
        COMMUNICATION_HW_DISABLED,
        COMMUNICATION_START,
        COMMUNICATION_END,
        RESET_PERFORMED,
        REMOTE_AUTHORIZATION_REQUEST,
        RXOVERRUN,
        ACCESSPOINT_RXHELD,
        ACCESSPOINT_DELETED,
        ACCESSPOINT_CREATED,
        ACCESSPOINT_REPLACED,
        ACCESSPOINT_CONFIRMED,
        ACCESSPOINT_UNCONFIRMED,
        ACCESSPOINT_ONLINE,
        ACCESSPOINT_OFFLINE,
        ACCESSPOINT_REQUEST_CLOCK_RESET,
        INTERNAL_ERROR,
        LOG_RETRIEVED,
        FIRMWARE_TAMPERED,
        LOCK_TAMPERED,
        AUDIT_LOG,
        MISSED_CALLBACKS_FROM_DSR,
        INTEGRITY_CHECK_FAILED,
        PRESENT_ON_BLACKLIST,
        BLACKLIST_CLEARED,
        BLACKLIST_LOADED,
        ESCAPE_RETURN_START,
        ESCAPE_RETURN_END,
        ACCESSPOINT_ENABLE_ENHANCED_MODE,
        ACCESSPOINT_DISABLE_ENHANCED_MODE,
        ACCESSPOINT_CHANGE_POWER_TYPE,
        BULK_IMPORT_STATUS,
        PRIVACY_START,
        PRIVACY_END,
        ACCESS_DENIED_PRIVACY,
        DOOR_OPEN,
        DOOR_CLOSE,
        DOOR_EXIT,
        ACCESS_DENIED_NOTACTIVATED,
        ACCESS_DENIED_DEACTIVATED
    }
}
