/*
 * Declares for WCF the IdPoint SOAP service and the wrapped messages it exchanges. Its operations
 * list, fetch, write and remove ID point configurations, ID data configurations and ID points,
 * read the last credential, send or read feedback and query capabilities. Each operation appears
 * as a blocking method and a Task-returning Async method with one Action, which WCF folds into a
 * single wire operation. The channel serializes a request class with XmlSerializer inside the
 * element named by WrapperName and fills the paired Response class from the reply. List replies
 * pair a page of entries with a NextStartReference string.
 */
namespace DalleMex.AxisIdPointService {

    /// <summary>
    /// XmlSerializerFormat with SupportFaults=true makes WCF use XmlSerializer, not
    /// DataContractSerializer, for both message bodies and fault details. Each operation repeats
    /// the same setting.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface AxisIdPointPort {
        /// <summary>
        /// Action is the SOAP action header sent for this operation. ReplyAction="*" makes the
        /// client accept the reply whatever action it carries. The request carries Limit and
        /// StartReference, and the reply returns NextStartReference with the entries.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointConfigurationListResponse GetIdPointConfigurationList(GetIdPointConfigurationListRequest request);
        /// <summary>
        /// Task-based form of the call above. It shares the Action, so WCF treats the pair as one
        /// operation, and the task faults with whatever the blocking call would throw.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointConfigurationListResponse> GetIdPointConfigurationListAsync(GetIdPointConfigurationListRequest request);
        /// <summary>
        /// Takes a Token array, so one call can fetch several configurations; they come back in the
        /// response's IdPointConfiguration array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointConfigurationResponse GetIdPointConfiguration(GetIdPointConfigurationRequest request);
        /// <summary>
        /// Awaitable counterpart of GetIdPointConfiguration, using the same request and response
        /// messages.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointConfigurationResponse> GetIdPointConfigurationAsync(GetIdPointConfigurationRequest request);
        /// <summary>
        /// Writes whole IdPointConfiguration objects; the reply lists tokens in
        /// SetIdPointConfigurationResponse.Token.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdPointConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetIdPointConfigurationResponse SetIdPointConfiguration(SetIdPointConfigurationRequest request);
        /// <summary>
        /// Async pair of SetIdPointConfiguration, with the same Action and the same messages.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdPointConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<SetIdPointConfigurationResponse> SetIdPointConfigurationAsync(SetIdPointConfigurationRequest request);
        /// <summary>
        /// Removes by token. The response type has no body members, so the call's only outcomes are
        /// returning normally or raising a fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdPointConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIdPointConfigurationResponse RemoveIdPointConfiguration(RemoveIdPointConfigurationRequest request);
        /// <summary>
        /// Task form; here too, completion without a fault is the only success signal.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdPointConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<RemoveIdPointConfigurationResponse> RemoveIdPointConfigurationAsync(RemoveIdPointConfigurationRequest request);
        /// <summary>
        /// Unlike the other lookups, this request holds one Token string rather than an array, yet
        /// the reply is an array of ConfigurationInfo.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfigurationInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointConfigurationInfoResponse GetIdPointConfigurationInfo(GetIdPointConfigurationInfoRequest request);
        /// <summary>
        /// Awaitable version of GetIdPointConfigurationInfo.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfigurationInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointConfigurationInfoResponse> GetIdPointConfigurationInfoAsync(GetIdPointConfigurationInfoRequest request);
        /// <summary>
        /// One Token goes in and an array of IdData comes out through GetLastCredentialResponse.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetLastCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetLastCredentialResponse GetLastCredential(GetLastCredentialRequest request);
        /// <summary>
        /// Task form of GetLastCredential, sharing its Action.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetLastCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetLastCredentialResponse> GetLastCredentialAsync(GetLastCredentialRequest request);
        /// <summary>
        /// Listing of ID data configurations. Limit is nullable here, as in the ID point
        /// configuration list.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdDataConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdDataConfigurationListResponse GetIdDataConfigurationList(GetIdDataConfigurationListRequest request);
        /// <summary>
        /// Async pair of GetIdDataConfigurationList.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdDataConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdDataConfigurationListResponse> GetIdDataConfigurationListAsync(GetIdDataConfigurationListRequest request);
        /// <summary>
        /// Fetches ID data configurations for a whole Token array in one round trip.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdDataConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdDataConfigurationResponse GetIdDataConfiguration(GetIdDataConfigurationRequest request);
        /// <summary>
        /// Awaitable GetIdDataConfiguration with identical messages.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdDataConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdDataConfigurationResponse> GetIdDataConfigurationAsync(GetIdDataConfigurationRequest request);
        /// <summary>
        /// Sends whole IdDataConfiguration objects; the reply carries a Token array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdDataConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetIdDataConfigurationResponse SetIdDataConfiguration(SetIdDataConfigurationRequest request);
        /// <summary>
        /// Task form of SetIdDataConfiguration.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdDataConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<SetIdDataConfigurationResponse> SetIdDataConfigurationAsync(SetIdDataConfigurationRequest request);
        /// <summary>
        /// Removal by Token array with an empty reply body, so a failure arrives only as a fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdDataConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIdDataConfigurationResponse RemoveIdDataConfiguration(RemoveIdDataConfigurationRequest request);
        /// <summary>
        /// Async pair of RemoveIdDataConfiguration.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdDataConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<RemoveIdDataConfigurationResponse> RemoveIdDataConfigurationAsync(RemoveIdDataConfigurationRequest request);
        /// <summary>
        /// Uses no message contract, so WCF builds the wrapper itself and names the element Token
        /// after the C# parameter. Renaming the parameter changes the XML sent. The IdPointFeedback
        /// result is returned directly, without a response class.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetFeedbackMessage", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        IdPointFeedback GetFeedbackMessage(string Token);
        /// <summary>
        /// Task form, taking the same single Token parameter.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetFeedbackMessage", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<IdPointFeedback> GetFeedbackMessageAsync(string Token);
        /// <summary>
        /// Takes no parameters, so the request body is only an empty operation wrapper. The reply's
        /// ServiceCapabilities object is returned as is.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        ServiceCapabilities GetServiceCapabilities();
        /// <summary>
        /// Awaitable GetServiceCapabilities.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<ServiceCapabilities> GetServiceCapabilitiesAsync();
        /// <summary>
        /// Listing of ID points. Here Limit is a plain int in the request, so a value is always
        /// sent.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointListResponse GetIdPointList(GetIdPointListRequest request);
        /// <summary>
        /// Task form of GetIdPointList.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointListResponse> GetIdPointListAsync(GetIdPointListRequest request);
        /// <summary>
        /// Looks up ID points by a Token array; the points found come back as an IdPoint array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointResponse GetIdPoint(GetIdPointRequest request);
        /// <summary>
        /// Async pair of GetIdPoint.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointResponse> GetIdPointAsync(GetIdPointRequest request);
        /// <summary>
        /// Listing of ID point info records, again with a non-nullable Limit.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointInfoListResponse GetIdPointInfoList(GetIdPointInfoListRequest request);
        /// <summary>
        /// Task form of GetIdPointInfoList.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointInfoListResponse> GetIdPointInfoListAsync(GetIdPointInfoListRequest request);
        /// <summary>
        /// Returns IdPointInfo records for a Token array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointInfoResponse GetIdPointInfo(GetIdPointInfoRequest request);
        /// <summary>
        /// Awaitable GetIdPointInfo, sharing its Action.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<GetIdPointInfoResponse> GetIdPointInfoAsync(GetIdPointInfoRequest request);
        /// <summary>
        /// Writes IdPoint objects; the reply holds a Token array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetIdPointResponse SetIdPoint(SetIdPointRequest request);
        /// <summary>
        /// Async pair of SetIdPoint.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<SetIdPointResponse> SetIdPointAsync(SetIdPointRequest request);
        /// <summary>
        /// Removes ID points by token. As with the other removals, the response is empty and errors
        /// surface as faults.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIdPointResponse RemoveIdPoint(RemoveIdPointRequest request);
        /// <summary>
        /// Task form of RemoveIdPoint.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<RemoveIdPointResponse> RemoveIdPointAsync(RemoveIdPointRequest request);
        /// <summary>
        /// Parameter-style like GetFeedbackMessage: the element name Token comes from the parameter
        /// name. The IdPointCapabilities result is returned without a response class.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        IdPointCapabilities GetIdPointCapabilities(string Token);
        /// <summary>
        /// Task form of GetIdPointCapabilities.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<IdPointCapabilities> GetIdPointCapabilitiesAsync(string Token);
        /// <summary>
        /// Its six parameters become child elements named after them, in declaration order, inside
        /// one wrapper. It returns void but is not marked IsOneWay, so the caller still blocks for
        /// the reply and sees any fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/FeedbackMessage", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        void FeedbackMessage(string Token, IdPointFeedback Profile, string OtherProfile, string Message, BinaryData Graphics, BinaryData Audio);
        /// <summary>
        /// Plain Task with no result: it completes when the reply arrives and faults when the
        /// service returns a fault.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/FeedbackMessage", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task FeedbackMessageAsync(string Token, IdPointFeedback Profile, string OtherProfile, string Message, BinaryData Graphics, BinaryData Audio);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationListResponse {
        /// <summary>
        /// Order 0 puts this string ahead of the entries inside the wrapper. The list requests take
        /// a StartReference of the same string type for continuing a listing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public string NextStartReference;
        /// <summary>
        /// The array is flattened: each IdPointConfiguration element after NextStartReference
        /// becomes one entry, with no list element around them.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")] public IdPointConfiguration[] IdPointConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationListRequest {
        /// <summary>
        /// Nullable, so a caller may leave the page size unset. GetIdPointListRequest.Limit, by
        /// contrast, is a plain int that sends 0 when never assigned.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Order 1 serializes it after Limit. It has the same string type as a list reply's
        /// NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationResponse {
        /// <summary>
        /// Holds the configurations found for the tokens sent in
        /// GetIdPointConfigurationRequest.Token, as repeated IdPointConfiguration elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")] public IdPointConfiguration[] IdPointConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationRequest {
        /// <summary>
        /// Each entry becomes its own Token element; a null or empty array sends the wrapper with
        /// no Token elements at all.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPointConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdPointConfigurationResponse {
        /// <summary>
        /// Tokens returned after writing, one Token element per array entry.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPointConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdPointConfigurationRequest {
        /// <summary>
        /// Each object serializes with its token as an XML attribute. Its DeviceUUID,
        /// IdDataConfiguration and Configuration values become ordered child elements, following
        /// the IdPointConfiguration class.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")] public IdPointConfiguration[] IdPointConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPointConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdPointConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPointConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdPointConfigurationRequest {
        /// <summary>
        /// Tokens of the configurations to remove, sent as repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationInfoResponse {
        /// <summary>
        /// ConfigurationInfo entries returned for the one token in the request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("ConfigurationInfo")] public ConfigurationInfo[] ConfigurationInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationInfo", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationInfoRequest {
        /// <summary>
        /// A single string rather than an array, so one call covers one token.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetLastCredentialResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetLastCredentialResponse {
        /// <summary>
        /// IdData entries returned for the one token of GetLastCredentialRequest, each as its own
        /// IdData element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdData")] public IdData[] IdData;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetLastCredential", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetLastCredentialRequest {
        /// <summary>
        /// A single token, like GetIdPointConfigurationInfoRequest.Token.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationListResponse {
        /// <summary>
        /// Same layout as the ID point configuration list reply: this string comes first, then the
        /// entries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public string NextStartReference;
        /// <summary>
        /// Flattened IdDataConfiguration array that follows NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")] public IdDataConfiguration[] IdDataConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationListRequest {
        /// <summary>
        /// Nullable page size, matching GetIdPointConfigurationListRequest.Limit.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Continuation string, placed after Limit by Order 1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationResponse {
        /// <summary>
        /// ID data configurations found for the request's Token array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")] public IdDataConfiguration[] IdDataConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationRequest {
        /// <summary>
        /// Repeated Token elements, one per ID data configuration to fetch.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdDataConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdDataConfigurationResponse {
        /// <summary>
        /// Tokens returned for the ID data configurations written.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdDataConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdDataConfigurationRequest {
        /// <summary>
        /// Objects to write, each sent as a sibling IdDataConfiguration element in array order.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")] public IdDataConfiguration[] IdDataConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdDataConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdDataConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdDataConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdDataConfigurationRequest {
        /// <summary>
        /// Tokens of the ID data configurations to remove; the reply that follows is empty.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointListResponse {
        /// <summary>
        /// Continuation string of the ID point list, serialized before the IdPoint entries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public string NextStartReference;
        /// <summary>
        /// Flattened IdPoint array that makes up the returned page.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] [System.Xml.Serialization.XmlElementAttribute("IdPoint")] public IdPoint[] IdPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointListRequest {
        /// <summary>
        /// A non-nullable int that is always serialized, so a request whose Limit was never
        /// assigned asks with a Limit of 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public int Limit;
        /// <summary>
        /// Continuation string, serialized after Limit.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointResponse {
        /// <summary>
        /// ID points found for the tokens in GetIdPointRequest.Token.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdPoint")] public IdPoint[] IdPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPoint", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointRequest {
        /// <summary>
        /// One Token element per ID point to fetch.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointInfoListResponse {
        /// <summary>
        /// Continuation string of the ID point info list, placed ahead of the entries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public string NextStartReference;
        /// <summary>
        /// Flattened IdPointInfo array forming the page.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] [System.Xml.Serialization.XmlElementAttribute("IdPointInfo")] public IdPointInfo[] IdPointInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointInfoListRequest {
        /// <summary>
        /// Plain int like GetIdPointListRequest.Limit, so 0 is sent when it is left unassigned.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] public int Limit;
        /// <summary>
        /// Continuation string, placed after Limit.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointInfoResponse {
        /// <summary>
        /// IdPointInfo records for the tokens of GetIdPointInfoRequest.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdPointInfo")] public IdPointInfo[] IdPointInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfo", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointInfoRequest {
        /// <summary>
        /// Repeated Token elements naming the ID points whose info is wanted.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPointResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdPointResponse {
        /// <summary>
        /// Tokens returned after writing ID points.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPoint", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdPointRequest {
        /// <summary>
        /// ID points to write, each serialized as its own IdPoint element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdPoint")] public IdPoint[] IdPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPointResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdPointResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPoint", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdPointRequest {
        /// <summary>
        /// Tokens of the ID points to remove. RemoveIdPointResponse has no body members, so only a
        /// fault signals failure.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }
}
