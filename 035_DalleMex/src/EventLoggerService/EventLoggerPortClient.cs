// Service contract and client of the EventLoggerService proxy: AxisController creates the client and sets its
// digest credentials; the audit trail itself is fetched as JSON from /vapix/eventlogger (FetchEvents).
namespace DalleMex.EventLoggerService {

    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface EventLoggerPort {
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLogger/FetchEvents", ReplyAction="*")]
        FetchEventsResponse FetchEvents(FetchEventsRequest request);
    }

    public partial class EventLoggerPortClient : System.ServiceModel.ClientBase<EventLoggerPort>, EventLoggerPort {
        public EventLoggerPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        FetchEventsResponse EventLoggerPort.FetchEvents(FetchEventsRequest request) { return base.Channel.FetchEvents(request); }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public partial class FilterKeyValue {
    }
}
