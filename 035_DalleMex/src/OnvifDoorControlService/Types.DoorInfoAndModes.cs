// Data types of the OnvifDoorControlService proxy that the proxy declares and the controllers do not read.
namespace DalleMex.OnvifDoorControlService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class DoorInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class ServiceCapabilities {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public enum DoorMode { Unknown, Locked, Unlocked, Accessed, Blocked, LockedDown, LockedOpen, DoubleLocked }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public enum DoorPhysicalState { Unknown, Open, Closed, Fault }
}
