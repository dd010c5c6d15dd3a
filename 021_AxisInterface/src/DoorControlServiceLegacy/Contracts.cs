// Service contract and message contracts of the DoorControlServiceLegacy proxy that its client uses (rebuilt from the client).
namespace AxisInterface.DoorControlServiceLegacy {

    /// <summary>
    /// Unlike the DoorControlService contract, this interface has no contract-level
    /// XmlSerializerFormatAttribute, so AxisServiceClients.Create finds none on the contract type
    /// and adds no operation behaviors. Each operation below carries its own attribute instead, and
    /// dropping one would leave that operation on the default serializer.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public interface DoorControlPort {
        /// <summary>
        /// Message contract style: the request type's MessageContractAttribute and body members
        /// define the whole SOAP body, so the parameter name here never appears on the wire. The
        /// Action string is sent as the SOAP action, and ReplyAction "*" accepts a reply with any
        /// action.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorInfoListResponse GetDoorInfoList(GetDoorInfoListRequest request);
        /// <summary>
        /// GetDoorInfoRequest carries tokens as repeated Token elements and GetDoorInfoResponse
        /// returns DoorInfo items the same way, so several doors can be queried in one call.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorInfoResponse GetDoorInfo(GetDoorInfoRequest request);
        /// <summary>
        /// AccessDoorResponse has no body members, so the returned object only shows that the
        /// device replied without a fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/AccessDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AccessDoorResponse AccessDoor(AccessDoorRequest request);
        /// <summary>
        /// LockDoorResponse is an empty wrapper; a caller learns that a lock was refused only
        /// through the exception a SOAP fault raises.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        LockDoorResponse LockDoor(LockDoorRequest request);
        /// <summary>
        /// As with LockDoor, the UnlockDoorResponse wrapper is empty, and the result is simply the
        /// absence of a fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/UnlockDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        UnlockDoorResponse UnlockDoor(UnlockDoorRequest request);
        /// <summary>
        /// BlockDoorResponse is an empty wrapper element in the door control namespace, and nothing
        /// is read from its content.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/BlockDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        BlockDoorResponse BlockDoor(BlockDoorRequest request);
        /// <summary>
        /// Lock-down and its release are two separate operations with their own Action strings, and
        /// both responses are empty wrappers.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        LockDownDoorResponse LockDownDoor(LockDownDoorRequest request);
        /// <summary>
        /// ReplyAction "*" accepts any action on the reply, but the reply body is still read
        /// against the LockDownReleaseDoorResponse wrapper name and namespace.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownReleaseDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        LockDownReleaseDoorResponse LockDownReleaseDoor(LockDownReleaseDoorRequest request);
        /// <summary>
        /// LockOpenDoorResponse is another member-less wrapper, so this call returns no door state;
        /// GetDoorState or GetDoorPriorityState can be called afterwards to read state.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        LockOpenDoorResponse LockOpenDoor(LockOpenDoorRequest request);
        /// <summary>
        /// Release counterpart of LockOpenDoor, sent with its own Action URI and answered by the
        /// empty LockOpenReleaseDoorResponse.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenReleaseDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        LockOpenReleaseDoorResponse LockOpenReleaseDoor(LockOpenReleaseDoorRequest request);
        /// <summary>
        /// DoubleLockDoorResponse, like the other door action responses here, has no members.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/DoubleLockDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        DoubleLockDoorResponse DoubleLockDoor(DoubleLockDoorRequest request);
        /// <summary>
        /// ReleaseDoorResponse is empty as well; ReleaseDoor has no counterpart in the
        /// DoorControlService contract.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/ReleaseDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        ReleaseDoorResponse ReleaseDoor(ReleaseDoorRequest request);
        /// <summary>
        /// SetDoor sends full Door objects and gets back strings as repeated Token elements, one
        /// array in and one array out.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/SetDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetDoorResponse SetDoor(SetDoorRequest request);
        /// <summary>
        /// List call paged with Limit and StartReference, the same pattern as GetDoorInfoList and
        /// GetPriorityConfigurationList.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorListResponse GetDoorList(GetDoorListRequest request);
        /// <summary>
        /// Fetches Door objects by token; GetDoorResponse returns them as repeated Door elements,
        /// the same element name that SetDoorRequest writes.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorResponse GetDoor(GetDoorRequest request);
        /// <summary>
        /// Removes doors named by token; RemoveDoorResponse has no members, so a call that returns
        /// without an exception is the only confirmation.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/RemoveDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveDoorResponse RemoveDoor(RemoveDoorRequest request);
        /// <summary>
        /// Takes one token, not an array, and returns that door's DoorPriorityAction items.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorPriorityState", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetDoorPriorityStateResponse GetDoorPriorityState(GetDoorPriorityStateRequest request);
        /// <summary>
        /// Stores PriorityConfiguration objects and returns strings in repeated Token elements, the
        /// same shape as SetDoor.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/SetPriorityConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetPriorityConfigurationResponse SetPriorityConfiguration(SetPriorityConfigurationRequest request);
        /// <summary>
        /// Paged list of priority configurations, using a request with Limit at Order=0 and
        /// StartReference at Order=1.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetPriorityConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetPriorityConfigurationListResponse GetPriorityConfigurationList(GetPriorityConfigurationListRequest request);
        /// <summary>
        /// Fetches priority configurations by an array of tokens; the response reuses the
        /// PriorityConfiguration element name that SetPriorityConfigurationRequest writes.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetPriorityConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetPriorityConfigurationResponse GetPriorityConfiguration(GetPriorityConfigurationRequest request);
        /// <summary>
        /// RemovePriorityConfigurationResponse is an empty wrapper, so removal reports nothing
        /// back.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/RemovePriorityConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemovePriorityConfigurationResponse RemovePriorityConfiguration(RemovePriorityConfigurationRequest request);
        /// <summary>
        /// No message contract and no parameters: WCF builds the request wrapper from the operation
        /// name, and the return value is read as ServiceCapabilities from the reply.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AxisInterface.DoorControlServiceLegacy.ServiceCapabilities GetServiceCapabilities();
        /// <summary>
        /// Takes a plain Token string rather than a message contract, so the parameter name Token
        /// becomes the child element name inside the GetDoorState wrapper, and renaming it changes
        /// the request XML.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorState", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AxisInterface.DoorControlServiceLegacy.DoorState GetDoorState(string Token);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfoList", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoListRequest {
        /// <summary>
        /// Limit is a nullable int at Order=0, so a caller may leave it null; it is written before
        /// StartReference inside the GetDoorInfoList wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        public System.Nullable<int> Limit;
        /// <summary>
        /// Cursor for continuing a GetDoorInfoList listing, written after Limit because of Order=1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfo", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoRequest {
        /// <summary>
        /// Each string becomes its own Token element directly inside the GetDoorInfo wrapper, with
        /// no enclosing array element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfoResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoResponse {
        /// <summary>
        /// DoorInfo items are read from repeated DoorInfo elements; without XmlElementAttribute the
        /// serializer would look for a single container element instead.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("DoorInfo")]
        public AxisInterface.DoorControlServiceLegacy.DoorInfo[] DoorInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AccessDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class AccessDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="LockDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class LockDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="UnlockDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class UnlockDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="BlockDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class BlockDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="LockDownDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class LockDownDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="LockDownReleaseDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class LockDownReleaseDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="LockOpenDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class LockOpenDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="LockOpenReleaseDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class LockOpenReleaseDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="DoubleLockDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class DoubleLockDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="ReleaseDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class ReleaseDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoor", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class SetDoorRequest {
        /// <summary>
        /// Door objects written as repeated Door elements inside the SetDoor wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Door")]
        public AxisInterface.DoorControlServiceLegacy.Door[] Door;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class SetDoorResponse {
        /// <summary>
        /// Strings returned for the stored doors, read from repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorList", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorListRequest {
        /// <summary>
        /// Same nullable Limit at Order=0 as GetDoorInfoListRequest, so a caller may leave the
        /// count null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        public System.Nullable<int> Limit;
        /// <summary>
        /// Cursor for continuing the door listing, placed after Limit by Order=1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoor", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorRequest {
        /// <summary>
        /// Door tokens to fetch, written as repeated Token elements in the GetDoor wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorResponse {
        /// <summary>
        /// Door items read from repeated Door elements, the same name that SetDoorRequest writes.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Door")]
        public AxisInterface.DoorControlServiceLegacy.Door[] Door;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoor", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class RemoveDoorRequest {
        /// <summary>
        /// Tokens of the doors to remove, each written as a separate Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class RemoveDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorPriorityState", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorPriorityStateRequest {
        /// <summary>
        /// A single Token string, unlike the token arrays of GetDoor and GetDoorInfo, so one
        /// request asks about one door.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorPriorityStateResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorPriorityStateResponse {
        /// <summary>
        /// DoorPriorityAction items read from repeated DoorPriorityAction elements for the one door
        /// named in the request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("DoorPriorityAction")]
        public AxisInterface.DoorControlServiceLegacy.DoorPriorityAction[] DoorPriorityAction;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetPriorityConfiguration", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class SetPriorityConfigurationRequest {
        /// <summary>
        /// PriorityConfiguration objects written as repeated PriorityConfiguration elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")]
        public AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] PriorityConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetPriorityConfigurationResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class SetPriorityConfigurationResponse {
        /// <summary>
        /// Strings returned for the stored priority configurations, read from repeated Token
        /// elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationList", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetPriorityConfigurationListRequest {
        /// <summary>
        /// Nullable Limit at Order=0 for paging the priority configuration list.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        public System.Nullable<int> Limit;
        /// <summary>
        /// Cursor for continuing the priority configuration list, placed after Limit by Order=1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfiguration", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetPriorityConfigurationRequest {
        /// <summary>
        /// Tokens of the priority configurations to fetch, written as repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetPriorityConfigurationResponse {
        /// <summary>
        /// PriorityConfiguration items read back under the same element name that
        /// SetPriorityConfigurationRequest writes.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")]
        public AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] PriorityConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemovePriorityConfiguration", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class RemovePriorityConfigurationRequest {
        /// <summary>
        /// Tokens of the priority configurations to delete; the matching response type has no
        /// members.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemovePriorityConfigurationResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class RemovePriorityConfigurationResponse {
    }
}
