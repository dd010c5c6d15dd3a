// Data types of the ConnectionService proxy that its messages and the controllers use.
namespace AxisInterface.ConnectionService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/connection")]
    public partial class Peer {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/connection")]
    public partial class PeerInfo {
    }

}
