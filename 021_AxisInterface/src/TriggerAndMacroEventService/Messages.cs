// Message contracts of the TriggerAndMacroEventService proxy and its client, with the operations that the controllers call.
namespace AxisInterface.TriggerAndMacroEventService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetEventInstances", WrapperNamespace="http://www.axis.com/vapix/ws/event1", IsWrapped=true)]
    public partial class GetEventInstancesRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetEventInstancesResponse", WrapperNamespace="http://www.axis.com/vapix/ws/event1", IsWrapped=true)]
    public partial class GetEventInstancesResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetScheduledEvents", WrapperNamespace="http://www.axis.com/vapix/ws/event1", IsWrapped=true)]
    public partial class GetScheduledEventsRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetScheduledEventsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/event1", IsWrapped=true)]
    public partial class GetScheduledEventsResponse {
    }

    public partial class EventClient : System.ServiceModel.ClientBase<Event> {
        /// <summary>
        /// Only construction is defined in this class body: the binding and endpoint come from the
        /// caller and are passed straight to ClientBase, so no configuration file is read.
        /// </summary>
        public EventClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
    }
}
