// Message contracts of the AxisRemoteIO proxy and its client, with the operations that the controllers call.
namespace AxisInterface.AxisRemoteIO {

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDevice", WrapperNamespace="http://www.axis.com/vapix/ws/axrio", IsWrapped=true)]
    public partial class SetDeviceRequest {
        /// <summary>
        /// Devices go out as repeated Device elements in the axrio namespace; the client's
        /// SetDevice fills this field from its argument.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/axrio", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Device")]
        public Device[] Device;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDeviceResponse", WrapperNamespace="http://www.axis.com/vapix/ws/axrio", IsWrapped=true)]
    public partial class SetDeviceResponse {
        /// <summary>
        /// Strings returned for the devices that were set, read from repeated Token elements;
        /// SetDevice returns this array unchanged.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/axrio", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDevices", WrapperNamespace="http://www.axis.com/vapix/ws/axrio", IsWrapped=true)]
    public partial class RemoveDevicesRequest {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/axrio", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDevicesResponse", WrapperNamespace="http://www.axis.com/vapix/ws/axrio", IsWrapped=true)]
    public partial class RemoveDevicesResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAddedDeviceList", WrapperNamespace="http://www.axis.com/vapix/ws/axrio", IsWrapped=true)]
    public partial class GetAddedDeviceListRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAddedDeviceListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/axrio", IsWrapped=true)]
    public partial class GetAddedDeviceListResponse {
        /// <summary>
        /// Read from repeated Device elements; GetAddedDeviceList hands this array straight back to
        /// its caller.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/axrio", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Device")]
        public Device[] Device;
    }

    public partial class RemoteIOPortClient : System.ServiceModel.ClientBase<RemoteIOPort> {
        /// <summary>
        /// Takes the binding and address that AxisServiceClients.Create builds and passes to its
        /// make delegate, so this constructor must keep the (Binding, EndpointAddress) shape.
        /// </summary>
        public RemoteIOPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Wraps the array in a SetDeviceRequest, calls the channel and unwraps the Token array; a
        /// SOAP fault or transport error from the call propagates as an exception.
        /// </summary>
        public string[] SetDevice(Device[] Device) { var r = Channel.SetDevice(new SetDeviceRequest { Device = Device }); return r.Token; }
        /// <summary>
        /// The RemoveDevicesResponse is assigned but has no members, so nothing is returned;
        /// completion without an exception is the only sign the call succeeded.
        /// </summary>
        public void RemoveDevices(string[] Token) { var r = Channel.RemoveDevices(new RemoveDevicesRequest { Token = Token }); }
        /// <summary>
        /// Sends an empty GetAddedDeviceList wrapper and returns the response's Device array as it
        /// is.
        /// </summary>
        public Device[] GetAddedDeviceList() { var r = Channel.GetAddedDeviceList(new GetAddedDeviceListRequest {  }); return r.Device; }
    }
}
