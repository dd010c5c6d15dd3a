// Service contract and client of the ScheduleServiceLegacy proxy, with the operations that AxisController calls.
namespace AxisInterface.ScheduleServiceLegacy {

    /// <summary>
    /// Same shape as the Axis schedule contract, but bound to the ONVIF schedule namespace and to
    /// the Schedule type of this namespace.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/schedule/wsdl")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface SchedulePort {
        /// <summary>
        /// Schedules are returned through the out array and the paging value as NextStartReference;
        /// a null Limit is omitted from the request.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/schedule/wsdl/GetScheduleList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetScheduleList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("Schedule")] out Schedule[] Schedule);
        /// <summary>
        /// Tokens go out as repeated Token elements; nothing is returned, so success shows only as
        /// the absence of a fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/schedule/wsdl/RemoveSchedule", ReplyAction="*")]
        void RemoveSchedule([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        /// <summary>
        /// Returns the Token array that the device sends back in its reply.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/schedule/wsdl/SetSchedule", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetSchedule([System.Xml.Serialization.XmlElement("Schedule")] Schedule[] Schedule);
    }

    public partial class SchedulePortClient : System.ServiceModel.ClientBase<SchedulePort>, SchedulePort {
        /// <summary>
        /// Binding and endpoint come from the caller rather than from configuration.
        /// </summary>
        public SchedulePortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// A direct pass-through to the channel, so callers receive the raw reply and any fault as
        /// an exception.
        /// </summary>
        public string GetScheduleList(System.Nullable<int> Limit, string StartReference, out Schedule[] Schedule) { return Channel.GetScheduleList(Limit, StartReference, out Schedule); }
        public void RemoveSchedule(string[] Token) { Channel.RemoveSchedule(Token); }
        public string[] SetSchedule(Schedule[] Schedule) { return Channel.SetSchedule(Schedule); }
    }
}
