// Service contract and client of the ScheduleService proxy, with the operations that AxisController calls.
namespace DalleMex.AxisScheduleService {

    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/schedule")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface ScheduleAxisPort {
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/schedule/GetScheduleList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetScheduleList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("Schedule")] out Schedule[] Schedule);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/schedule/RemoveSchedule", ReplyAction="*")]
        void RemoveSchedule([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/schedule/SetSchedule", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetSchedule([System.Xml.Serialization.XmlElement("Schedule")] Schedule[] Schedule);
    }

    public partial class ScheduleAxisPortClient : System.ServiceModel.ClientBase<ScheduleAxisPort>, ScheduleAxisPort {
        public ScheduleAxisPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        public string GetScheduleList(System.Nullable<int> Limit, string StartReference, out Schedule[] Schedule) { return Channel.GetScheduleList(Limit, StartReference, out Schedule); }
        public void RemoveSchedule(string[] Token) { Channel.RemoveSchedule(Token); }
        public string[] SetSchedule(Schedule[] Schedule) { return Channel.SetSchedule(Schedule); }
    }
}
