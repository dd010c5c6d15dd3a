using System.CodeDom.Compiler;
using System.ServiceModel;

namespace AxisInterface.RealtimeEventService
{
    [ServiceContract(Namespace = "http://www.onvif.org/ver10/events/wsdl", ConfigurationName = "RealtimeEventService.PullPointSubscription")]
    [GeneratedCode("System.ServiceModel", "4.0.0.0")]
    public interface PullPointSubscription
    {
        [OperationContract(Action = "http://www.onvif.org/ver10/events/wsdl/PullPointSubscription/PullMessagesRequest", ReplyAction = "http://www.onvif.org/ver10/events/wsdl/PullPointSubscription/PullMessagesResponse")]
        [FaultContract(typeof(PullMessagesFaultResponse), Action = "http://www.onvif.org/ver10/events/wsdl/PullPointSubscription/PullMessages/Fault/PullMessagesFaultResponse", Name = "PullMessagesFaultResponse")]
        [XmlSerializerFormat(SupportFaults = true)]
        [return: MessageParameter(Name = "CurrentTime")]
        PullMessagesResponse PullMessages(PullMessagesRequest request);

        [OperationContract(Action = "http://www.onvif.org/ver10/events/wsdl/PullPointSubscription/SetSynchronizationPointRequest", ReplyAction = "http://www.onvif.org/ver10/events/wsdl/PullPointSubscription/SetSynchronizationPointResponse")]
        [XmlSerializerFormat(SupportFaults = true)]
        void SetSynchronizationPoint();
    }
}
