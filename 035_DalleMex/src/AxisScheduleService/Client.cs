// Service contract and client of the ScheduleService proxy, with the operations that AxisController calls
// (message contracts, as the PACS proxy has them, so the repeated Schedule/Token elements are read the same way).
namespace DalleMex.AxisScheduleService {

    /// <summary>
    /// XmlSerializerFormat at contract and operation level makes WCF use XmlSerializer, which is
    /// what honours the XmlElement attributes on the message members below.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/schedule")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface ScheduleAxisPort {
        /// <summary>
        /// The Action URI must match what the device expects for this call; ReplyAction "*" lets
        /// any reply action be accepted.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/schedule/GetScheduleList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetScheduleListResponse GetScheduleList(GetScheduleListRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/schedule/RemoveSchedule", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveScheduleResponse RemoveSchedule(RemoveScheduleRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/schedule/SetSchedule", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetScheduleResponse SetSchedule(SetScheduleRequest request);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetScheduleList", WrapperNamespace="http://www.axis.com/vapix/ws/schedule", IsWrapped=true)]
    public partial class GetScheduleListRequest {
        /// <summary>
        /// Order fixes the element sequence inside the GetScheduleList wrapper: Limit first, then
        /// StartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=0)] public System.Nullable<int> Limit;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetScheduleListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/schedule", IsWrapped=true)]
    public partial class GetScheduleListResponse {
        /// <summary>
        /// NextStartReference comes first in the response body and is what the convenience
        /// GetScheduleList returns, so a caller can pass it as StartReference for the next page.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=0)] public string NextStartReference;
        /// <summary>
        /// Schedules arrive as repeated Schedule elements with no container element, the same shape
        /// SetScheduleRequest sends.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=1)] [System.Xml.Serialization.XmlElementAttribute("Schedule")] public Schedule[] Schedule;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveSchedule", WrapperNamespace="http://www.axis.com/vapix/ws/schedule", IsWrapped=true)]
    public partial class RemoveScheduleRequest {
        /// <summary>
        /// One request can name several schedules; each token is written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveScheduleResponse", WrapperNamespace="http://www.axis.com/vapix/ws/schedule", IsWrapped=true)]
    public partial class RemoveScheduleResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetSchedule", WrapperNamespace="http://www.axis.com/vapix/ws/schedule", IsWrapped=true)]
    public partial class SetScheduleRequest {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Schedule")] public Schedule[] Schedule;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetScheduleResponse", WrapperNamespace="http://www.axis.com/vapix/ws/schedule", IsWrapped=true)]
    public partial class SetScheduleResponse {
        /// <summary>
        /// The response lists tokens as repeated Token elements; the SetSchedule overload hands
        /// this array straight back.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/schedule", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    public partial class ScheduleAxisPortClient : System.ServiceModel.ClientBase<ScheduleAxisPort>, ScheduleAxisPort {
        /// <summary>
        /// Binding and address come entirely from the caller, so no configuration-file endpoint is
        /// read.
        /// </summary>
        public ScheduleAxisPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Explicit interface implementations pass the message-contract objects straight to the
        /// channel; the public overloads below build the request and unpack the response instead.
        /// </summary>
        GetScheduleListResponse ScheduleAxisPort.GetScheduleList(GetScheduleListRequest request) { return Channel.GetScheduleList(request); }
        RemoveScheduleResponse ScheduleAxisPort.RemoveSchedule(RemoveScheduleRequest request) { return Channel.RemoveSchedule(request); }
        SetScheduleResponse ScheduleAxisPort.SetSchedule(SetScheduleRequest request) { return Channel.SetSchedule(request); }
        /// <summary>
        /// Builds the request from Limit and StartReference, copies the response schedules into the
        /// out parameter and returns NextStartReference, so one call yields both the page and the
        /// cursor.
        /// </summary>
        public string GetScheduleList(System.Nullable<int> Limit, string StartReference, out Schedule[] Schedule) {
            var response = Channel.GetScheduleList(new GetScheduleListRequest { Limit = Limit, StartReference = StartReference });
            Schedule = response.Schedule;
            return response.NextStartReference;
        }
        /// <summary>
        /// The empty response is discarded; a SOAP fault still surfaces as an exception from the
        /// channel.
        /// </summary>
        public void RemoveSchedule(string[] Token) { Channel.RemoveSchedule(new RemoveScheduleRequest { Token = Token }); }
        /// <summary>
        /// Returns only the Token array of the response.
        /// </summary>
        public string[] SetSchedule(Schedule[] Schedule) { return Channel.SetSchedule(new SetScheduleRequest { Schedule = Schedule }).Token; }
    }
}
