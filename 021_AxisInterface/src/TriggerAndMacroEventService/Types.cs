// Data types of the TriggerAndMacroEventService proxy that its messages and the controllers use.
namespace AxisInterface.TriggerAndMacroEventService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    public partial class ExtensibleDocumented {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    public partial class InvalidScheduleFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    public partial class InvalidScheduledEventIDFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    public partial class NewScheduledEvent {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    public partial class ScheduledEventAlreadyExistsFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    public partial class ScheduledEventNotFoundFault {
    }

}
