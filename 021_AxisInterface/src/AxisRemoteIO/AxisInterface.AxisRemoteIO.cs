namespace AxisInterface.AxisRemoteIO {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/axrio", ConfigurationName="AxisRemoteIO.RemoteIOPort")]
    public interface RemoteIOPort {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/axrio/SetDevice", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetDeviceResponse SetDevice(SetDeviceRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/axrio/RemoveDevices", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveDevicesResponse RemoveDevices(RemoveDevicesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/axrio/GetAddedDeviceList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Device")]
        GetAddedDeviceListResponse GetAddedDeviceList(GetAddedDeviceListRequest request);
    }
}
