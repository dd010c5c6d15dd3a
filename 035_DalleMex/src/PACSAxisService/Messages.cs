/*
 * Declares the message contracts WCF uses for each operation of the access-control service proxy.
 * Each Request class is wrapped in an element named after its operation, and each Response class
 * in an element named after the operation plus Response, all in one service namespace. Body
 * members are written and read in their Order sequence inside that wrapper. Arrays marked with
 * XmlElement appear as repeated sibling elements, not a nested list. The paged List calls pair
 * Limit and StartReference in the request with NextStartReference and a page of items in the
 * reply, while Get, Set and Remove calls address items through Token arrays.
 */
namespace DalleMex.PACSAxisService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerConfigurationListResponse {
        /// <summary>
        /// Reference for resuming on the next call: it is copied into the StartReference of the
        /// next GetAccessControllerConfigurationList request. Order 0 places it ahead of the items
        /// in the reply body.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of configurations. Because XmlElement flattens the array, they are read from
        /// repeated AccessControllerConfiguration elements directly under the wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AccessControllerConfiguration")] public AccessControllerConfiguration[] AccessControllerConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerConfigurationListRequest {
        /// <summary>
        /// A plain int, so a value is always sent, and an instance built without setting it sends
        /// 0. By contrast, the nullable Limit of several other List requests can be left null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int Limit;
        /// <summary>
        /// Takes the NextStartReference from the previous page's reply so the listing continues
        /// after that page. Order 1 puts it after Limit in the body.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetMasterDBStateResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetMasterDBStateResponse {
        /// <summary>
        /// The matching request has no body members, so the wrapper element alone makes up the
        /// call. All three counts in this reply are non-nullable ints and always hold a number.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int NbrTotalPages;
        /// <summary>
        /// Counted in the same page unit as NbrTotalPages, so their difference gives pages in use.
        /// For example, 100 total and 30 free leaves 70.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public int NbrFreePages;
        /// <summary>
        /// Held as an int, so this contract cannot represent a size above 2,147,483,647.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=2)] public int SizeOnDisk;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetMasterDBState", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetMasterDBStateRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerInfoListResponse {
        /// <summary>
        /// Continuation point for the controller info listing: pass it back as StartReference to
        /// fetch the page after this one.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// Summary records for this page, each read from its own AccessControllerInfo element under
        /// the wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AccessControllerInfo")] public AccessControllerInfo[] AccessControllerInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerInfoListRequest {
        /// <summary>
        /// Non-nullable like the configuration listing's Limit, so 0 is sent when the caller leaves
        /// it unset.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int Limit;
        /// <summary>
        /// Order 1 places it after Limit. It receives the NextStartReference of the previous
        /// GetAccessControllerInfoList reply.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerInfoResponse {
        /// <summary>
        /// Uses the same element name as the list reply's items but has no NextStartReference,
        /// because this lookup is driven by the tokens in the request rather than by paging.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessControllerInfo")] public AccessControllerInfo[] AccessControllerInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerInfo", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerInfoRequest {
        /// <summary>
        /// Each string becomes its own Token element, so asking for two tokens sends two sibling
        /// Token elements in one request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerListResponse {
        /// <summary>
        /// Reference for the next page of full AccessController records, to be fed into
        /// StartReference of the following GetAccessControllerList call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// Full controller records, as opposed to the AccessControllerInfo summaries returned by
        /// the info listing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AccessController")] public AccessController[] AccessController;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerListRequest {
        /// <summary>
        /// Nullable, so a caller can leave the page size unset instead of sending a number. The
        /// controller info and configuration listings use a plain int here instead.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Receives the previous page's NextStartReference to continue the controller listing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerResponse {
        /// <summary>
        /// Full records for the requested tokens. As with the other token lookups in this file, the
        /// reply has no paging reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessController")] public AccessController[] AccessController;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessController", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerRequest {
        /// <summary>
        /// Controller tokens to look up, written as repeated Token elements under the
        /// GetAccessController wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessControllerResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessControllerResponse {
        /// <summary>
        /// Tokens reported back for the stored controllers, one Token element each. This reply is
        /// where a caller obtains the tokens of what it wrote.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessController", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessControllerRequest {
        /// <summary>
        /// Complete controller records to store, sent as repeated AccessController elements, so
        /// several entries go out in a single call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessController")] public AccessController[] AccessController;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessControllerResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessControllerResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessController", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessControllerRequest {
        /// <summary>
        /// Tokens to delete. RemoveAccessControllerResponse has no body members, so a completed
        /// call returns no data about what was removed.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessControllerConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessControllerConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessControllerConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessControllerConfigurationRequest {
        /// <summary>
        /// Tokens of the configurations to delete. The matching response is empty, as for every
        /// Remove operation in this file.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessControllerConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessControllerConfigurationResponse {
        /// <summary>
        /// Tokens returned for the configurations that were set, read from repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessControllerConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessControllerConfigurationRequest {
        /// <summary>
        /// Configurations to store, each in its own AccessControllerConfiguration element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessControllerConfiguration")] public AccessControllerConfiguration[] AccessControllerConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerConfigurationResponse {
        /// <summary>
        /// Configurations for the tokens named in the request, read from repeated elements with no
        /// paging reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessControllerConfiguration")] public AccessControllerConfiguration[] AccessControllerConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessControllerConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessControllerConfigurationRequest {
        /// <summary>
        /// Configuration tokens to fetch. An array of three strings produces three Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetStandardAttributeListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetStandardAttributeListResponse {
        /// <summary>
        /// The request has no body members and this reply has no NextStartReference, so the
        /// complete standard attribute list arrives in a single response.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Attribute")] public Attribute[] Attribute;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetStandardAttributeList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetStandardAttributeListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetVendorAttributeListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetVendorAttributeListResponse {
        /// <summary>
        /// Uses the same Attribute element name and type as the standard list, so one reader can
        /// handle both replies. This call is likewise unpaged and takes no arguments.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Attribute")] public Attribute[] Attribute;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetVendorAttributeList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetVendorAttributeListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="VerifyRequestResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class VerifyRequestResponse {
        /// <summary>
        /// A bool, so the reply always yields a decision, and an unset value reads as false.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public bool AccessGranted;
        /// <summary>
        /// Text returned beside the decision. The contract places no rule on when it is filled.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string Reason;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="VerifyRequest", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class VerifyRequestRequest {
        /// <summary>
        /// Orders 0 to 5 fix the body sequence of these six members. RequestAccessRequest declares
        /// the same members in the same order, so one set of values can fill either request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string Token;
        /// <summary>
        /// Identification data sent as repeated IdData elements, so several items can be presented
        /// in a single check.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("IdData")] public IdData[] IdData;
        /// <summary>
        /// SourceToken and TargetToken are plain strings sent at Order 2 and 3. The contract itself
        /// does not tie them to any list of known tokens.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=2)] public string SourceToken;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=3)] public string TargetToken;
        /// <summary>
        /// A free-form string, whose values this contract does not restrict.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=4)] public string Action;
        /// <summary>
        /// Name/value pairs, each written as an Environment element. Because of Order 5 they come
        /// after all the other members.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=5)] [System.Xml.Serialization.XmlElementAttribute("Environment")] public NameValue[] Environment;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RequestAccessResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RequestAccessResponse {
        /// <summary>
        /// Same AccessGranted and Reason shape as VerifyRequestResponse, so both replies can be
        /// read by the same handling code. An unset bool again reads as false.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public bool AccessGranted;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string Reason;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RequestAccess", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RequestAccessRequest {
        /// <summary>
        /// Same six members in the same order as VerifyRequestRequest. On the wire, only the
        /// RequestAccess wrapper name tells the two operations apart.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string Token;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("IdData")] public IdData[] IdData;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=2)] public string SourceToken;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=3)] public string TargetToken;
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=4)] public string Action;
        /// <summary>
        /// Written last, after Action, as repeated Environment elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=5)] [System.Xml.Serialization.XmlElementAttribute("Environment")] public NameValue[] Environment;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialInfoListResponse {
        /// <summary>
        /// Continuation reference for credential summaries, returned so the next
        /// GetCredentialInfoList call can resume.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of CredentialInfo summaries, read from repeated elements directly under the
        /// wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("CredentialInfo")] public CredentialInfo[] CredentialInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialInfoListRequest {
        /// <summary>
        /// A plain int, like the other info listings except the access profile one, which takes a
        /// nullable Limit.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int Limit;
        /// <summary>
        /// Fed from the previous GetCredentialInfoList reply's NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialInfoResponse {
        /// <summary>
        /// Summaries for the requested credential tokens, with no paging reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("CredentialInfo")] public CredentialInfo[] CredentialInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialInfo", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialInfoRequest {
        /// <summary>
        /// Credential tokens, one Token element each, looked up in a single call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialListResponse {
        /// <summary>
        /// Reference for the next page of full credential records.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// Full Credential records, in contrast to the CredentialInfo summaries of the info
        /// listing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("Credential")] public Credential[] Credential;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialListRequest {
        /// <summary>
        /// A nullable page size, matching GetAccessControllerList, so it may be left null rather
        /// than sent as 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Continues the credential listing from the previous reply's NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialResponse {
        /// <summary>
        /// Full credential records for the tokens in the request, with no paging reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Credential")] public Credential[] Credential;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredential", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialRequest {
        /// <summary>
        /// Credential tokens to fetch as full records.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetCredentialResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetCredentialResponse {
        /// <summary>
        /// Tokens returned for the stored credentials, one Token element each.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetCredential", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetCredentialRequest {
        /// <summary>
        /// Credentials to store, sent as repeated Credential elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Credential")] public Credential[] Credential;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveCredentialResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveCredentialResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveCredential", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveCredentialRequest {
        /// <summary>
        /// Credential tokens to delete. RemoveCredentialResponse carries nothing back.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileInfoListResponse {
        /// <summary>
        /// Continuation reference for access profile summaries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of AccessProfileInfo summaries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AccessProfileInfo")] public AccessProfileInfo[] AccessProfileInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileInfoListRequest {
        /// <summary>
        /// Nullable, unlike the int Limit of the other info listings in this file.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Receives the previous page's NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileInfoResponse {
        /// <summary>
        /// Access profile summaries for the requested tokens, without paging.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessProfileInfo")] public AccessProfileInfo[] AccessProfileInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileInfo", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileInfoRequest {
        /// <summary>
        /// Access profile tokens, written as repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileListResponse {
        /// <summary>
        /// Reference for the next page of full access profiles.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// Full AccessProfile records for this page.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AccessProfile")] public AccessProfile[] AccessProfile;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileListRequest {
        /// <summary>
        /// A nullable page size, as in the other full-record listings except GetAreaList.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Resumes after the page whose reply supplied this reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfileResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileResponse {
        /// <summary>
        /// Full access profiles for the requested tokens, with no paging reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessProfile")] public AccessProfile[] AccessProfile;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessProfile", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessProfileRequest {
        /// <summary>
        /// Access profile tokens to fetch.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessProfileResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessProfileResponse {
        /// <summary>
        /// Tokens returned for the stored access profiles.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessProfile", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessProfileRequest {
        /// <summary>
        /// Access profiles to store, one AccessProfile element each.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessProfile")] public AccessProfile[] AccessProfile;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessProfileResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessProfileResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessProfile", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessProfileRequest {
        /// <summary>
        /// Access profile tokens to delete. The reply is empty.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileInfoListResponse {
        /// <summary>
        /// Continuation reference for authentication profile summaries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of AuthenticationProfileInfo summaries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AuthenticationProfileInfo")] public AuthenticationProfileInfo[] AuthenticationProfileInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileInfoListRequest {
        /// <summary>
        /// A plain int, so an unset value goes out as 0, whereas the full authentication profile
        /// listing takes a nullable Limit.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int Limit;
        /// <summary>
        /// Takes the previous reply's NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileInfoResponse {
        /// <summary>
        /// Authentication profile summaries for the requested tokens, unpaged.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AuthenticationProfileInfo")] public AuthenticationProfileInfo[] AuthenticationProfileInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileInfo", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileInfoRequest {
        /// <summary>
        /// Authentication profile tokens, one Token element each.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileListResponse {
        /// <summary>
        /// Reference for the next page of full authentication profiles.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// Full AuthenticationProfile records for this page.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AuthenticationProfile")] public AuthenticationProfile[] AuthenticationProfile;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileListRequest {
        /// <summary>
        /// Nullable, so the page size can be omitted, unlike the int Limit of the matching info
        /// listing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Continues from the prior page's reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfileResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileResponse {
        /// <summary>
        /// Full authentication profiles for the requested tokens.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AuthenticationProfile")] public AuthenticationProfile[] AuthenticationProfile;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAuthenticationProfile", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAuthenticationProfileRequest {
        /// <summary>
        /// Authentication profile tokens to fetch.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAuthenticationProfileResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAuthenticationProfileResponse {
        /// <summary>
        /// Tokens returned for the stored authentication profiles.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAuthenticationProfile", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAuthenticationProfileRequest {
        /// <summary>
        /// Authentication profiles to store, as repeated AuthenticationProfile elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AuthenticationProfile")] public AuthenticationProfile[] AuthenticationProfile;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAuthenticationProfileResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAuthenticationProfileResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAuthenticationProfile", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAuthenticationProfileRequest {
        /// <summary>
        /// Authentication profile tokens to delete. The reply carries no members.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdMatchOperatorsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetIdMatchOperatorsResponse {
        /// <summary>
        /// The request has no body members and the reply has no paging reference, so every
        /// IdMatchOperator comes back in one response.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("IdMatchOperator")] public IdMatchOperator[] IdMatchOperator;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdMatchOperators", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetIdMatchOperatorsRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessPointListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessPointListResponse {
        /// <summary>
        /// Reference for the next page of access points.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of AccessPoint records, read from repeated elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AccessPoint")] public AccessPoint[] AccessPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessPointList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessPointListRequest {
        /// <summary>
        /// A nullable page size, as in GetAccessControllerList.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public System.Nullable<int> Limit;
        /// <summary>
        /// Fed from the previous GetAccessPointList reply.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessPointResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessPointResponse {
        /// <summary>
        /// Access points for the requested tokens, with no paging reference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessPoint")] public AccessPoint[] AccessPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAccessPoint", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAccessPointRequest {
        /// <summary>
        /// Access point tokens to fetch, one Token element each.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessPointResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessPointResponse {
        /// <summary>
        /// Tokens returned for the stored access points.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAccessPoint", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAccessPointRequest {
        /// <summary>
        /// Access points to store, each as its own AccessPoint element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AccessPoint")] public AccessPoint[] AccessPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessPointResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessPointResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAccessPoint", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAccessPointRequest {
        /// <summary>
        /// Access point tokens to delete. RemoveAccessPointResponse is empty.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAreaResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAreaResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveArea", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class RemoveAreaRequest {
        /// <summary>
        /// Area tokens to delete. As with the other Remove calls, the reply has no body members.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAreaResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAreaResponse {
        /// <summary>
        /// Tokens returned for the stored areas.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetArea", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAreaRequest {
        /// <summary>
        /// Areas to store, sent as repeated Area elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Area")] public Area[] Area;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAreaListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAreaListResponse {
        /// <summary>
        /// Reference for the next page of areas.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of Area records.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("Area")] public Area[] Area;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAreaList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAreaListRequest {
        /// <summary>
        /// A plain int, unlike the nullable Limit of the other full-record listings, so leaving it
        /// unset sends 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int Limit;
        /// <summary>
        /// Continues the area listing from the previous reply's NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAreaResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAreaResponse {
        /// <summary>
        /// Areas for the requested tokens, unpaged.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Area")] public Area[] Area;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetArea", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAreaRequest {
        /// <summary>
        /// Area tokens to fetch.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("Token")] public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAntipassbackDataListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAntipassbackDataListResponse {
        /// <summary>
        /// Reference for the next page of antipassback entries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public string NextStartReference;
        /// <summary>
        /// One page of AntipassbackData entries, read from repeated elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] [System.Xml.Serialization.XmlElementAttribute("AntipassbackData")] public AntipassbackData[] AntipassbackData;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAntipassbackDataList", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetAntipassbackDataListRequest {
        /// <summary>
        /// A plain int, so 0 is sent when it is left unset.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] public int Limit;
        /// <summary>
        /// Takes the previous GetAntipassbackDataList reply's NextStartReference.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)] public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAntipassbackDataResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAntipassbackDataResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAntipassbackData", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class SetAntipassbackDataRequest {
        /// <summary>
        /// Entries to store, as repeated AntipassbackData elements. Unlike the other Set replies,
        /// SetAntipassbackDataResponse has no members, so no tokens come back.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)] [System.Xml.Serialization.XmlElementAttribute("AntipassbackData")] public AntipassbackData[] AntipassbackData;
    }
}
