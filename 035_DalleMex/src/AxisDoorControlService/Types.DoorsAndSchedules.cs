// Data types of the AxisDoorControlService proxy that the proxy declares and the controllers do not read.
namespace DalleMex.AxisDoorControlService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DataEntity {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class PriorityConfiguration {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class Door {
        /// <summary>
        /// Serialized as an XML attribute named token on the Door element, not as a child element.
        /// The lowercase name is also the name used on the wire.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// DataType duration leaves the string unchanged, so it must already hold xs:duration text
        /// such as PT10S. The same holds for the other time properties below.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration")]
        public string AccessTime { get; set; }
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration")]
        public string OpenTooLongTime { get; set; }
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration")]
        public string PreAlarmTime { get; set; }
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration")]
        public string ExtendedAccessTime { get; set; }
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration")]
        public string ExtendedOpenTooLongTime { get; set; }
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration")]
        public string HeartbeatInterval { get; set; }
        /// <summary>
        /// A plain string element, not the PriorityConfiguration class declared above.
        /// </summary>
        public string PriorityConfiguration { get; set; }
        public string DefaultPriority { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DoorSchedule {
        /// <summary>
        /// Each entry becomes its own ScheduledState element, with no enclosing list element.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("ScheduledState")]
        public ScheduledState[] ScheduledState { get; set; }
        public string PriorityLevel { get; set; }
    }
}
