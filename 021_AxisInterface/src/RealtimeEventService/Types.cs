// Data types of the RealtimeEventService proxy that its messages and the controllers use.
namespace AxisInterface.RealtimeEventService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="")]
    public partial class PullMessagesFaultResponse {
    }

}
