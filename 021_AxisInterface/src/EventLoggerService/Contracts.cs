// Service contract and message contracts of the EventLoggerService proxy that its client uses (rebuilt from the client).
namespace AxisInterface.EventLoggerService {

    /// <summary>
    /// The contract fetches logged events and alarms and removes logged alarms. Like the
    /// configuration contract, it uses XmlSerializer formatting and accepts any reply action.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public interface EventLoggerPort {
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLogger/FetchEvents", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        FetchEventsResponse FetchEvents(FetchEventsRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLogger/FetchAlarms", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        FetchAlarmsResponse FetchAlarms(FetchAlarmsRequest request);
        /// <summary>
        /// Removal is acknowledged by an empty RemoveLoggedAlarmResponse wrapper. A failure comes
        /// back as a SOAP fault, read through the XmlSerializer because SupportFaults is set.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLogger/RemoveLoggedAlarm", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveLoggedAlarmResponse RemoveLoggedAlarm(RemoveLoggedAlarmRequest request);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveLoggedAlarm", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public partial class RemoveLoggedAlarmRequest {
        /// <summary>
        /// Each alarm token to remove is written as its own Token element inside the
        /// RemoveLoggedAlarm wrapper, so a null array sends only the wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveLoggedAlarmResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public partial class RemoveLoggedAlarmResponse {
    }
}
