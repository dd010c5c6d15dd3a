// Data types of the DoorControlService proxy that its messages and the controllers use.
namespace DalleMex.OnvifDoorControlService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class AccessDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class BlockDoorExtension {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class DoorState {
        /// <summary>
        /// Physical condition of the door. Unknown is the first member of DoorPhysicalState, so a
        /// new DoorState reads Unknown here until a value is assigned or deserialized.
        /// </summary>
        public DoorPhysicalState DoorPhysicalState { get; set; }
        /// <summary>
        /// Set separately from DoorPhysicalState, so any pairing can be represented, such as Closed
        /// with Unlocked. A new instance also starts at DoorMode.Unknown, because that is the
        /// enum's first member.
        /// </summary>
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
    public partial class UnlockDoorExtension {
    }

}
