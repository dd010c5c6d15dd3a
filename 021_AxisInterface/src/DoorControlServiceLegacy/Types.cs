// Data types of the DoorControlServiceLegacy proxy that its messages and the controllers use.
namespace AxisInterface.DoorControlServiceLegacy {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class AccessDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class BlockDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class Door {
        /// <summary>
        /// The token property has no XmlElement attribute, so XmlSerializer uses the member name as
        /// the element name. Its lower-case spelling is the name read and written, and XML names
        /// are case sensitive, so renaming it would stop the value from binding.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// AccessTime and the timing values after it are plain strings, so this type does no
        /// parsing or range check. The text the device sends passes through unchanged, and callers
        /// must parse it themselves.
        /// </summary>
        public string AccessTime { get; set; }
        public string ExtendedAccessTime { get; set; }
        public string OpenTooLongTime { get; set; }
        public string ExtendedOpenTooLongTime { get; set; }
        public string PreAlarmTime { get; set; }
        public string HeartbeatInterval { get; set; }
        /// <summary>
        /// DefaultPriority and PriorityConfiguration are typed as string, so their content arrives
        /// as text rather than as an instance of the PriorityConfiguration class in this namespace.
        /// </summary>
        public string DefaultPriority { get; set; }
        public string PriorityConfiguration { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class DoorInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class DoorPriorityAction {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class DoorState {
        /// <summary>
        /// XmlSerializer maps enum values by member name. If the element is absent, the property
        /// keeps the default, Unknown, because it is the first member. Text that matches no member
        /// makes deserialization throw.
        /// </summary>
        public DoorPhysicalState DoorPhysicalState { get; set; }
        public DoorMode DoorMode { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class DoubleLockDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class LockDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class LockDownDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class LockDownReleaseDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class LockOpenDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class LockOpenReleaseDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class PriorityConfiguration {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class ReleaseDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class UnlockDoorExtension {
    }

    /// <summary>
    /// Members take the values 0 to 7 in declared order, but the wire carries their names. Renaming
    /// a member changes what is sent and accepted, while reordering changes only the numbers.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public enum DoorMode { Unknown, Locked, Unlocked, Accessed, Blocked, LockedDown, LockedOpen, DoubleLocked }

    /// <summary>
    /// The same name-based mapping applies here, and Unknown, as the first member, is the value 0
    /// that an unset DoorPhysicalState holds.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public enum DoorPhysicalState { Unknown, Open, Closed, Fault }
}
