/*
 * Declares the ONVIF door control SOAP contract as a WCF service interface together with the
 * wrapped message classes for listing doors, reading door info and granting access. Every
 * operation appears twice, a blocking method and a Task-returning one with the same Action, and
 * WCF binds each pair to one operation. Operations with several body parts go through
 * message-contract classes whose Order values fix the XML element sequence; GetDoorState and the
 * lock-style commands instead take plain parameters that WCF wraps by operation name. Door listing
 * is paged: GetDoorInfoListResponse returns NextStartReference alongside the DoorInfo elements.
 */
namespace DalleMex.OnvifDoorControlService {

    /// <summary>
    /// XmlSerializerFormat with SupportFaults makes WCF serialize bodies and declared faults with
    /// XmlSerializer, so the XmlElement attributes in the message classes apply.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface DoorControlPort {
        /// <summary>
        /// Without MessageParameter the return value would be read from an element named
        /// GetServiceCapabilitiesResult; this names it Capabilities instead.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetServiceCapabilities", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Capabilities")]
        ServiceCapabilities GetServiceCapabilities();
        /// <summary>
        /// Task twin of the call above with the same Action; WCF maps both to one operation, so the
        /// two must keep identical Action and parameter names.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetServiceCapabilities", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Capabilities")]
        System.Threading.Tasks.Task<ServiceCapabilities> GetServiceCapabilitiesAsync();
        /// <summary>
        /// Uses wrapped message contracts, so GetDoorInfoListRequest and GetDoorInfoListResponse
        /// define the whole body, including the paging fields.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorInfoList", ReplyAction="*")]
        GetDoorInfoListResponse GetDoorInfoList(GetDoorInfoListRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorInfoListResponse> GetDoorInfoListAsync(GetDoorInfoListRequest request);
        /// <summary>
        /// Takes a token array and answers with a DoorInfo array, so several doors are looked up in
        /// one round trip.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorInfo", ReplyAction="*")]
        GetDoorInfoResponse GetDoorInfo(GetDoorInfoRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorInfoResponse> GetDoorInfoAsync(GetDoorInfoRequest request);
        /// <summary>
        /// The single Token parameter is wrapped by WCF itself in a GetDoorState element, and the
        /// result is read from a DoorState element.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorState", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="DoorState")]
        DoorState GetDoorState(string Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorState", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="DoorState")]
        System.Threading.Tasks.Task<DoorState> GetDoorStateAsync(string Token);
        /// <summary>
        /// AccessDoor needs the full AccessDoorRequest with its timing fields; its response class
        /// carries no members.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/AccessDoor", ReplyAction="*")]
        AccessDoorResponse AccessDoor(AccessDoorRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/AccessDoor", ReplyAction="*")]
        System.Threading.Tasks.Task<AccessDoorResponse> AccessDoorAsync(AccessDoorRequest request);
        /// <summary>
        /// Not marked one-way, so this void call still waits for the device's reply, and a fault
        /// surfaces as an exception.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDoor", ReplyAction="*")]
        void LockDoor(string Token, string PriorityLevel, LockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDoor", ReplyAction="*")]
        System.Threading.Tasks.Task LockDoorAsync(string Token, string PriorityLevel, LockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/UnlockDoor", ReplyAction="*")]
        void UnlockDoor(string Token, string PriorityLevel, UnlockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/UnlockDoor", ReplyAction="*")]
        System.Threading.Tasks.Task UnlockDoorAsync(string Token, string PriorityLevel, UnlockDoorExtension Extension);
        /// <summary>
        /// The remaining commands share one shape: door token, priority level as an unchecked
        /// string, and an operation-specific extension object.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/BlockDoor", ReplyAction="*")]
        void BlockDoor(string Token, string PriorityLevel, BlockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/BlockDoor", ReplyAction="*")]
        System.Threading.Tasks.Task BlockDoorAsync(string Token, string PriorityLevel, BlockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownDoor", ReplyAction="*")]
        void LockDownDoor(string Token, string PriorityLevel, LockDownDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownDoor", ReplyAction="*")]
        System.Threading.Tasks.Task LockDownDoorAsync(string Token, string PriorityLevel, LockDownDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownReleaseDoor", ReplyAction="*")]
        void LockDownReleaseDoor(string Token, string PriorityLevel, LockDownReleaseDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownReleaseDoor", ReplyAction="*")]
        System.Threading.Tasks.Task LockDownReleaseDoorAsync(string Token, string PriorityLevel, LockDownReleaseDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenDoor", ReplyAction="*")]
        void LockOpenDoor(string Token, string PriorityLevel, LockOpenDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenDoor", ReplyAction="*")]
        System.Threading.Tasks.Task LockOpenDoorAsync(string Token, string PriorityLevel, LockOpenDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenReleaseDoor", ReplyAction="*")]
        void LockOpenReleaseDoor(string Token, string PriorityLevel, LockOpenReleaseDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenReleaseDoor", ReplyAction="*")]
        System.Threading.Tasks.Task LockOpenReleaseDoorAsync(string Token, string PriorityLevel, LockOpenReleaseDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/DoubleLockDoor", ReplyAction="*")]
        void DoubleLockDoor(string Token, string PriorityLevel, DoubleLockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/DoubleLockDoor", ReplyAction="*")]
        System.Threading.Tasks.Task DoubleLockDoorAsync(string Token, string PriorityLevel, DoubleLockDoorExtension Extension);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfoListResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoListResponse {
        /// <summary>
        /// NextStartReference is written before the DoorInfo elements; it is the cursor a caller
        /// can pass back as StartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)] public string NextStartReference;
        /// <summary>
        /// Doors arrive as repeated DoorInfo elements with no container.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)] [System.Xml.Serialization.XmlElementAttribute("DoorInfo")] public DoorInfo[] DoorInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfoList", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoListRequest {
        /// <summary>
        /// Unlike the nullable Limit of the schedule request, this int is always sent, so an unset
        /// request goes out with Limit 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)] public int Limit;
        /// <summary>
        /// Order 1 places StartReference after Limit inside the GetDoorInfoList wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfoResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoResponse {
        /// <summary>
        /// Same DoorInfo element shape as the list response, without a paging cursor.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("DoorInfo")] public DoorInfo[] DoorInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDoorInfo", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class GetDoorInfoRequest {
        /// <summary>
        /// Each requested door token is written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AccessDoorResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class AccessDoorResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AccessDoor", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public partial class AccessDoorRequest {
        /// <summary>
        /// Order fixes the body sequence: Token, UseExtendedTime, AccessTime, OpenTooLongTime,
        /// PreAlarmTime, then Extension.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)] public string Token;
        /// <summary>
        /// A plain bool, so it is always sent, as false when left unset.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)] public bool UseExtendedTime;
        /// <summary>
        /// The three time fields are strings passed through without parsing or format checks.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=2)] public string AccessTime;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=3)] public string OpenTooLongTime;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=4)] public string PreAlarmTime;
        /// <summary>
        /// Extension comes last in the body, after all the timing fields.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=5)] public AccessDoorExtension Extension;
    }
}
