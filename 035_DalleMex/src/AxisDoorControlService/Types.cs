// Data types of the AxisDoorControlService proxy that its messages and the controllers use.
namespace DalleMex.AxisDoorControlService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class AccessDoorWithoutUnlockExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class ConfigurationInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DoorScheduleConfiguration {
        /// <summary>
        /// Members without an XmlElement attribute serialize under their own names, so this one
        /// maps to a lowercase "token" element. Renaming it would change the XML.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// The array is flattened: each entry becomes its own DoorSchedule element directly inside
        /// the parent, with no list element around them.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("DoorSchedule")]
        public DoorSchedule[] DoorSchedule { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class ReleaseDoorExtension {
    }

}

namespace DalleMex.AxisDoorControlService {
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class Configuration {
        /// <summary>
        /// Name and Value together form one key–value entry; neither is checked or constrained
        /// here.
        /// </summary>
        public string Name { get; set; }
        public string Value { get; set; }
    }
}

namespace DalleMex.AxisDoorControlService {
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class ScheduledState {
        /// <summary>
        /// Repeated ScheduleToken elements, one per array entry, with no wrapper element.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("ScheduleToken")]
        public string[] ScheduleToken { get; set; }
        /// <summary>
        /// Serialized as an EnterAction element through DoorActionType's own XML mapping.
        /// </summary>
        public DoorActionType EnterAction { get; set; }
    }
}
