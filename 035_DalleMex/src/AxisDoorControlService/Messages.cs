/*
 * Declares the SOAP message contracts for the Axis DoorControl service, one request and one
 * response class per operation, paired by wrapper name (for example GetDoorList with
 * GetDoorListResponse). Each class is a wrapped message body whose wrapper element name and
 * namespace come from MessageContractAttribute. Body members are written inside the wrapper in the
 * sequence of their Order values. Arrays marked with XmlElementAttribute appear as repeated
 * sibling elements with no enclosing list element. The list operations send Limit and
 * StartReference and get back NextStartReference together with a page of items. Every class is
 * partial, so other parts may add members.
 */
namespace DalleMex.AxisDoorControlService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationListResponse {
        /// <summary>
        /// Order 0 puts NextStartReference ahead of the repeated DoorConfiguration elements in the
        /// reply wrapper, so the reply reads reference first, then the items.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string NextStartReference;
        /// <summary>
        /// Each configuration in the reply is its own DoorConfiguration element directly under the
        /// wrapper. When the reply holds no such elements the array may be null rather than empty,
        /// so check it before reading its Length.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] [System.Xml.Serialization.XmlElementAttribute("DoorConfiguration")] public DoorConfiguration[] DoorConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationListRequest {
        /// <summary>
        /// Nullable so a request can go without a limit. When it is set, for example to 50, that
        /// number is written as the Limit element at Order 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Order 1 places StartReference after Limit in the GetDoorConfigurationList wrapper. A
        /// first request can leave it null, and a later one can pass the NextStartReference of the
        /// previous response.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationResponse {
        /// <summary>
        /// Filled with one entry per DoorConfiguration element in the reply to
        /// GetDoorConfigurationRequest.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("DoorConfiguration")] public DoorConfiguration[] DoorConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationRequest {
        /// <summary>
        /// Several tokens go in one call. Each string is written as its own Token element, so an
        /// array of two tokens gives two sibling Token elements inside the GetDoorConfiguration
        /// wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorConfigurationResponse {
        /// <summary>
        /// The reply lists tokens as repeated Token elements, one array entry per element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorConfigurationRequest {
        /// <summary>
        /// Several configurations can be written in one call, each serialized as its own
        /// DoorConfiguration element in the SetDoorConfiguration wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("DoorConfiguration")] public DoorConfiguration[] DoorConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorConfigurationRequest {
        /// <summary>
        /// Items are named only by token. RemoveDoorConfigurationResponse declares no body members,
        /// so a completed call returns nothing to read, and a failure can only come back as a SOAP
        /// fault.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationInfoResponse {
        /// <summary>
        /// The request names one Token, yet the reply is still an array of repeated
        /// ConfigurationInfo elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("ConfigurationInfo")] public ConfigurationInfo[] ConfigurationInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorConfigurationInfo", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorConfigurationInfoRequest {
        /// <summary>
        /// A single string rather than an array, so one call asks about one token only.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorScheduleConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorScheduleConfigurationResponse {
        /// <summary>
        /// Same reply shape as SetDoorConfigurationResponse: the tokens come back as repeated Token
        /// elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorScheduleConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorScheduleConfigurationRequest {
        /// <summary>
        /// Schedule configurations are set as a batch of repeated DoorScheduleConfiguration
        /// elements, in the same way as SetDoorConfigurationRequest sends door configurations.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("DoorScheduleConfiguration")] public DoorScheduleConfiguration[] DoorScheduleConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorScheduleConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorScheduleConfigurationListResponse {
        /// <summary>
        /// Order 0 puts the reference ahead of the page of schedule configurations, as in
        /// GetDoorConfigurationListResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string NextStartReference;
        /// <summary>
        /// The array may be null when the reply carries no DoorScheduleConfiguration elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] [System.Xml.Serialization.XmlElementAttribute("DoorScheduleConfiguration")] public DoorScheduleConfiguration[] DoorScheduleConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorScheduleConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorScheduleConfigurationListRequest {
        /// <summary>
        /// Same paging fields as GetDoorConfigurationListRequest: a nullable Limit at Order 0,
        /// which is unset when null, and StartReference at Order 1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public System.Nullable<int> Limit;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorScheduleConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorScheduleConfigurationResponse {
        /// <summary>
        /// One entry per DoorScheduleConfiguration element in the reply to
        /// GetDoorScheduleConfigurationRequest.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("DoorScheduleConfiguration")] public DoorScheduleConfiguration[] DoorScheduleConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorScheduleConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorScheduleConfigurationRequest {
        /// <summary>
        /// Accepts several tokens, each written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorScheduleConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorScheduleConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorScheduleConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorScheduleConfigurationRequest {
        /// <summary>
        /// RemoveDoorScheduleConfigurationResponse has no body members, so only a fault signals a
        /// failed removal.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AccessDoorWithoutUnlockResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class AccessDoorWithoutUnlockResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AccessDoorWithoutUnlock", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class AccessDoorWithoutUnlockRequest {
        /// <summary>
        /// Takes a single door token, not an array, so each door needs its own
        /// AccessDoorWithoutUnlock call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string Token;
        /// <summary>
        /// A plain bool is always written, so a request that never sets it sends false.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] public bool UseExtendedTime;
        /// <summary>
        /// Unlike the Door properties, these three times carry no duration data type here. The text
        /// is written exactly as given, so it must already be in xs:duration form, for example PT5S
        /// for five seconds.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=2)] public string AccessTime;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=3)] public string OpenTooLongTime;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=4)] public string PreAlarmTime;
        /// <summary>
        /// Order 5 keeps Extension last in the wrapper, after the three times.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=5)] public AccessDoorWithoutUnlockExtension Extension;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoorResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorResponse {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetDoor", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetDoorRequest {
        /// <summary>
        /// Doors are written as repeated Door elements. The Door type carries its token as an XML
        /// attribute and its times as duration strings.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Door")] public Door[] Door;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorListResponse {
        /// <summary>
        /// Order 0 puts the reference before the repeated Door elements of this page.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string NextStartReference;
        /// <summary>
        /// May be null when the reply contains no Door elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] [System.Xml.Serialization.XmlElementAttribute("Door")] public Door[] Door;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorList", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorListRequest {
        /// <summary>
        /// A nullable Limit and a StartReference, in that order, as in the other list requests.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public System.Nullable<int> Limit;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorResponse {
        /// <summary>
        /// One entry per Door element in the reply to GetDoorRequest.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Door")] public Door[] Door;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoor", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorRequest {
        /// <summary>
        /// Several door tokens can be asked for at once, each written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoorResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveDoor", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemoveDoorRequest {
        /// <summary>
        /// RemoveDoorResponse has no body members, so a completed call yields nothing to inspect.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorPriorityStateResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorPriorityStateResponse {
        /// <summary>
        /// The request names a single door token, yet the reply is a list of repeated
        /// DoorPriorityAction elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("DoorPriorityAction")] public DoorPriorityAction[] DoorPriorityAction;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorPriorityState", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetDoorPriorityStateRequest {
        /// <summary>
        /// A single string, so priority state is asked for one door per call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetPriorityConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetPriorityConfigurationResponse {
        /// <summary>
        /// Tokens come back as repeated Token elements, one array entry per element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetPriorityConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class SetPriorityConfigurationRequest {
        /// <summary>
        /// Several priority configurations can be set in one call, each as its own
        /// PriorityConfiguration element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")] public PriorityConfiguration[] PriorityConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetPriorityConfigurationListResponse {
        /// <summary>
        /// Order 0 puts the reference before the page of PriorityConfiguration elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public string NextStartReference;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")] public PriorityConfiguration[] PriorityConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetPriorityConfigurationListRequest {
        /// <summary>
        /// Unlike the Limit of the other list requests, this is a plain int, so it is always
        /// written. A request that never sets it sends 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] public int Limit;
        /// <summary>
        /// Order 1 places StartReference after Limit, the same order as in the other list requests.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetPriorityConfigurationResponse {
        /// <summary>
        /// One entry per PriorityConfiguration element in the reply to
        /// GetPriorityConfigurationRequest.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")] public PriorityConfiguration[] PriorityConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class GetPriorityConfigurationRequest {
        /// <summary>
        /// Accepts several tokens, each written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemovePriorityConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemovePriorityConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemovePriorityConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public partial class RemovePriorityConfigurationRequest {
        /// <summary>
        /// RemovePriorityConfigurationResponse has no body members, so a failed removal surfaces
        /// only as a SOAP fault.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }
}
