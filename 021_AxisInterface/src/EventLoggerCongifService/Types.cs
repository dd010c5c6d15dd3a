// Data types of the EventLoggerCongifService proxy that its messages and the controllers use.
namespace AxisInterface.EventLoggerCongifService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig")]
    public partial class KeyValue {
    }

}
