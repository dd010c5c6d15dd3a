// Service contract and message contracts of the AxisDoorControlServiceLegacy proxy that its client uses (rebuilt from the client).
namespace AxisInterface.AxisDoorControlServiceLegacy {

    /// <summary>
    /// This contract uses the same namespace and Action strings as the AxisDoorControlService
    /// contract. Its interface and message types are still separate CLR types, so values from one
    /// cannot be passed to the other without copying. It declares ten operations covering only door
    /// configurations, schedule configurations and AccessDoorWithoutUnlock.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public interface AxisDoorControlPort {
        /// <summary>
        /// The paged door configuration list, with the same SOAP action as in the newer contract.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorConfigurationListResponse GetDoorConfigurationList(GetDoorConfigurationListRequest request);
        /// <summary>
        /// Multi-token lookup whose request and reply use this namespace's own message classes.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorConfigurationResponse GetDoorConfiguration(GetDoorConfigurationRequest request);
        /// <summary>
        /// The reply returns tokens only, as in the newer contract.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoorConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetDoorConfigurationResponse SetDoorConfiguration(SetDoorConfigurationRequest request);
        /// <summary>
        /// Removal call whose response type declares no body members.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoorConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveDoorConfigurationResponse RemoveDoorConfiguration(RemoveDoorConfigurationRequest request);
        /// <summary>
        /// Takes one token string rather than an array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfigurationInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorConfigurationInfoResponse GetDoorConfigurationInfo(GetDoorConfigurationInfoRequest request);
        /// <summary>
        /// Writes schedule configurations and gets their tokens back.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoorScheduleConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetDoorScheduleConfigurationResponse SetDoorScheduleConfiguration(SetDoorScheduleConfigurationRequest request);
        /// <summary>
        /// Paged schedule configuration list.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorScheduleConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorScheduleConfigurationListResponse GetDoorScheduleConfigurationList(GetDoorScheduleConfigurationListRequest request);
        /// <summary>
        /// Lookup of schedule configurations by a token array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorScheduleConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorScheduleConfigurationResponse GetDoorScheduleConfiguration(GetDoorScheduleConfigurationRequest request);
        /// <summary>
        /// Schedule removal whose success reply has an empty body.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoorScheduleConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveDoorScheduleConfigurationResponse RemoveDoorScheduleConfiguration(RemoveDoorScheduleConfigurationRequest request);
        /// <summary>
        /// The last operation of this contract. No door, priority or release calls follow it here.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/AccessDoorWithoutUnlock", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AccessDoorWithoutUnlockResponse AccessDoorWithoutUnlock(AccessDoorWithoutUnlockRequest request);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationRequest {
        /// <summary>
        /// Each token is written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationResponse {
        /// <summary>
        /// Repeated DoorConfiguration children collected into the array. It can be null when the
        /// reply has none.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("DoorConfiguration")]
        public DoorConfiguration[] DoorConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorConfigurationRequest {
        /// <summary>
        /// Configurations to write, one element each, all in one request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("DoorConfiguration")]
        public DoorConfiguration[] DoorConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorConfigurationResponse {
        /// <summary>
        /// Tokens returned for the written configurations.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorConfigurationRequest {
        /// <summary>
        /// Tokens to remove, as repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationInfo", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationInfoRequest {
        /// <summary>
        /// A single string element, so one call covers one token.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationInfoResponse {
        /// <summary>
        /// Repeated ConfigurationInfo children. The members of that type decide what XmlSerializer
        /// keeps from each element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("ConfigurationInfo")]
        public ConfigurationInfo[] ConfigurationInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorScheduleConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorScheduleConfigurationRequest {
        /// <summary>
        /// Schedule configurations to write, one element each.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("DoorScheduleConfiguration")]
        public DoorScheduleConfiguration[] DoorScheduleConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorScheduleConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorScheduleConfigurationResponse {
        /// <summary>
        /// Tokens returned for the written schedule configurations.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorScheduleConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorScheduleConfigurationRequest {
        /// <summary>
        /// Schedule configuration tokens to fetch.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorScheduleConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorScheduleConfigurationResponse {
        /// <summary>
        /// Schedule configurations returned for those tokens.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("DoorScheduleConfiguration")]
        public DoorScheduleConfiguration[] DoorScheduleConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorScheduleConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorScheduleConfigurationRequest {
        /// <summary>
        /// Schedule configuration tokens to remove.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorScheduleConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorScheduleConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AccessDoorWithoutUnlockResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class AccessDoorWithoutUnlockResponse {
    }
}
