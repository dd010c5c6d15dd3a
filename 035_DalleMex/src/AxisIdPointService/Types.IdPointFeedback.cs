// Data types of the AxisIdPointService proxy that the proxy declares and the controllers do not read.
namespace DalleMex.AxisIdPointService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdPointFeedback {
    }
}
