// Service contract and message contracts of the AxisGPIOService proxy that its client uses (rebuilt from the client).
namespace AxisInterface.AxisGPIOService {

    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public interface AxisGPIOPort {
        /// <summary>
        /// With XmlSerializerFormat and SupportFaults, both the messages and SOAP fault details go
        /// through XmlSerializer, so the XML attributes on the message and data types decide the
        /// exact wire format.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisGPIO/GetPortList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetPortListResponse GetPortList(GetPortListRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisGPIO/GetPort", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetPortResponse GetPort(GetPortRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisGPIO/SetPort", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetPortResponse SetPort(SetPortRequest request);
        /// <summary>
        /// This operation uses no message contract, so WCF builds its request and response wrappers
        /// and its result element from its default naming based on the operation name.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisGPIO/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AxisInterface.AxisGPIOService.ServiceCapabilities GetServiceCapabilities();
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPort", WrapperNamespace="http://www.axis.com/vapix/ws/AxisGPIO", IsWrapped=true)]
    public partial class GetPortRequest {
        /// <summary>
        /// Each string in the array becomes a separate PortId element inside the GetPort wrapper,
        /// so several ports can be asked for in one call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("PortId")]
        public string[] PortId;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPortResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisGPIO", IsWrapped=true)]
    public partial class GetPortResponse {
        /// <summary>
        /// The Port elements are read into this field only if they arrive inside a GetPortResponse
        /// wrapper in the AxisGPIO namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Port")]
        public AxisInterface.AxisGPIOService.Port[] Port;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetPort", WrapperNamespace="http://www.axis.com/vapix/ws/AxisGPIO", IsWrapped=true)]
    public partial class SetPortRequest {
        /// <summary>
        /// SetPort sends whole Port objects but its reply holds only PortId strings, so any state
        /// after the write has to be read back with GetPort.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Port")]
        public AxisInterface.AxisGPIOService.Port[] Port;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetPortResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisGPIO", IsWrapped=true)]
    public partial class SetPortResponse {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("PortId")]
        public string[] PortId;
    }
}
