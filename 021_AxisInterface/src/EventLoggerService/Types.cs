// Data types of the EventLoggerService proxy that its messages and the controllers use.
namespace AxisInterface.EventLoggerService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public partial class FetchedEventKeyValue {
        public string Key { get; set; }
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public partial class FilterKeyValue {
    }

}
