// Service contract and client of the PACSAxisService proxy, with the operations that AxisController calls.
namespace AxisInterface.PACSAxisService {

    /// <summary>
    /// These two attributes make the channel use XmlSerializer instead of DataContractSerializer,
    /// both for message bodies and, through SupportFaults, for fault details. Every operation below
    /// sits under this namespace, and each Action extends it with the operation name.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface PACSAxisPort {
        /// <summary>
        /// ReplyAction "*" accepts a reply whatever action header it carries. The return value is
        /// read from the NextStartReference element, and the controllers are read from repeated
        /// AccessController elements with no wrapping array element. Limit is nullable, so it can
        /// be left out of the request.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAccessControllerList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AccessController")] out AccessController[] AccessController);
        /// <summary>
        /// Unlike the list operations around it, this one takes and returns message-contract
        /// objects. The client below offers both this form and a flattened overload that matches
        /// the out-parameter shape of the other lists.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessPointList", ReplyAction="*")]
        GetAccessPointListResponse GetAccessPointList(GetAccessPointListRequest request);
        /// <summary>
        /// This has the same shape as GetAccessControllerList: an optional Limit, a StartReference
        /// in, the NextStartReference element returned, and the profiles read from repeated
        /// AccessProfile elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAccessProfileList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AccessProfile")] out AccessProfile[] AccessProfile);
        /// <summary>
        /// This has the same paging shape again, with the authentication profiles read from
        /// repeated AuthenticationProfile elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAuthenticationProfileList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AuthenticationProfile")] out AuthenticationProfile[] AuthenticationProfile);
        /// <summary>
        /// Credential listing also goes through a request and a response message.
        /// GetCredentialListResponse below fixes the body layout of the reply.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialList", ReplyAction="*")]
        GetCredentialListResponse GetCredentialList(GetCredentialListRequest request);
        /// <summary>
        /// Credentials are fetched by token. The tokens go out as repeated Token elements, and the
        /// result is read back from Credential elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredential", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Credential")]
        Credential[] GetCredential([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        /// <summary>
        /// The Remove operations send their tokens as repeated Token elements and return nothing.
        /// They are still request-reply calls, so the caller waits for the reply, and a fault comes
        /// back as an exception from the channel.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessController", ReplyAction="*")]
        void RemoveAccessController([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessPoint", ReplyAction="*")]
        void RemoveAccessPoint([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessProfile", ReplyAction="*")]
        void RemoveAccessProfile([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAuthenticationProfile", ReplyAction="*")]
        void RemoveAuthenticationProfile([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveCredential", ReplyAction="*")]
        void RemoveCredential([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        /// <summary>
        /// The Set operations send their items as repeated elements named after the item type. They
        /// return the strings the service sends back in Token elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessController", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAccessController([System.Xml.Serialization.XmlElement("AccessController")] AccessController[] AccessController);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessPoint", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAccessPoint([System.Xml.Serialization.XmlElement("AccessPoint")] AccessPoint[] AccessPoint);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessProfile", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAccessProfile([System.Xml.Serialization.XmlElement("AccessProfile")] AccessProfile[] AccessProfile);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAuthenticationProfile", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAuthenticationProfile([System.Xml.Serialization.XmlElement("AuthenticationProfile")] AuthenticationProfile[] AuthenticationProfile);
        /// <summary>
        /// SetCredential returns tokens like the other Set operations. Each Credential's
        /// ValidFromSpecified and ValidToSpecified flags decide whether its dates are sent at all.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetCredential", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetCredential([System.Xml.Serialization.XmlElement("Credential")] Credential[] Credential);
        /// <summary>
        /// Areas follow the same paging shape, with each Area read from a repeated Area element.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAreaList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAreaList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("Area")] out Area[] Area);
        /// <summary>
        /// GetArea, RemoveArea and SetArea mirror the credential get, remove and set operations,
        /// but for Area items.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetArea", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Area")]
        Area[] GetArea([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveArea", ReplyAction="*")]
        void RemoveArea([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetArea", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetArea([System.Xml.Serialization.XmlElement("Area")] Area[] Area);
        /// <summary>
        /// This takes no arguments and reads one CredentialStatistics element.
        /// PACSAxisServiceLegacy declares its own contract for the same action, bound to a separate
        /// CredentialStatistics type.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialStatistics", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="CredentialStatistics")]
        CredentialStatistics GetCredentialStatistics();
        /// <summary>
        /// Antipassback records go out as repeated AntipassbackData elements, each pairing a
        /// credential token string with a current-area string. Nothing is returned.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAntipassbackData", ReplyAction="*")]
        void SetAntipassbackData([System.Xml.Serialization.XmlElement("AntipassbackData")] AntipassbackData[] AntipassbackData);
        /// <summary>
        /// This takes a single credential token as a plain string, not the token array the Remove
        /// operations use.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ResetAntipassbackViolation", ReplyAction="*")]
        void ResetAntipassbackViolation(string CredentialToken);
    }

    public partial class PACSAxisPortClient : System.ServiceModel.ClientBase<PACSAxisPort>, PACSAxisPort {
        /// <summary>
        /// The binding and address go straight to ClientBase, so the endpoint is whatever the
        /// caller builds and is not read from a configuration file.
        /// </summary>
        public PACSAxisPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Each public method forwards its arguments unchanged to Channel, so serialization,
        /// transport errors and faults reach the caller as the channel raises them.
        /// </summary>
        public string GetAccessControllerList(System.Nullable<int> Limit, string StartReference, out AccessController[] AccessController) { return Channel.GetAccessControllerList(Limit, StartReference, out AccessController); }
        // The lists are read through message contracts, as AxisDoorControlPortClient reads GetDoorList (Mono's WCF reads unwrapped arrays only so).
        public string GetAccessPointList(System.Nullable<int> Limit, string StartReference, out AccessPoint[] AccessPoint) { var r = Channel.GetAccessPointList(new GetAccessPointListRequest(Limit, StartReference)); AccessPoint = r.AccessPoint; return r.NextStartReference; }
        public string GetAccessProfileList(System.Nullable<int> Limit, string StartReference, out AccessProfile[] AccessProfile) { return Channel.GetAccessProfileList(Limit, StartReference, out AccessProfile); }
        public string GetAuthenticationProfileList(System.Nullable<int> Limit, string StartReference, out AuthenticationProfile[] AuthenticationProfile) { return Channel.GetAuthenticationProfileList(Limit, StartReference, out AuthenticationProfile); }
        /// <summary>
        /// These explicit interface implementations satisfy PACSAxisPort for the two
        /// message-contract operations while keeping them off the class's public members. Callers
        /// of the class see only the flattened overloads.
        /// </summary>
        GetAccessPointListResponse PACSAxisPort.GetAccessPointList(GetAccessPointListRequest request) { return Channel.GetAccessPointList(request); }
        GetCredentialListResponse PACSAxisPort.GetCredentialList(GetCredentialListRequest request) { return Channel.GetCredentialList(request); }
        /// <summary>
        /// This builds the request from Limit and StartReference, then splits the response: the
        /// credentials go to the out parameter and NextStartReference is returned, the same shape
        /// as GetAccessControllerList.
        /// </summary>
        public string GetCredentialList(System.Nullable<int> Limit, string StartReference, out Credential[] Credential) { var r = Channel.GetCredentialList(new GetCredentialListRequest(Limit, StartReference)); Credential = r.Credential; return r.NextStartReference; }
        public Credential[] GetCredential(string[] Token) { return Channel.GetCredential(Token); }
        public void RemoveAccessController(string[] Token) { Channel.RemoveAccessController(Token); }
        public void RemoveAccessPoint(string[] Token) { Channel.RemoveAccessPoint(Token); }
        public void RemoveAccessProfile(string[] Token) { Channel.RemoveAccessProfile(Token); }
        public void RemoveAuthenticationProfile(string[] Token) { Channel.RemoveAuthenticationProfile(Token); }
        public void RemoveCredential(string[] Token) { Channel.RemoveCredential(Token); }
        public string[] SetAccessController(AccessController[] AccessController) { return Channel.SetAccessController(AccessController); }
        public string[] SetAccessPoint(AccessPoint[] AccessPoint) { return Channel.SetAccessPoint(AccessPoint); }
        public string[] SetAccessProfile(AccessProfile[] AccessProfile) { return Channel.SetAccessProfile(AccessProfile); }
        public string[] SetAuthenticationProfile(AuthenticationProfile[] AuthenticationProfile) { return Channel.SetAuthenticationProfile(AuthenticationProfile); }
        /// <summary>
        /// The returned tokens are exactly what the channel read from the reply's Token elements;
        /// nothing here matches them to the submitted credentials.
        /// </summary>
        public string[] SetCredential(Credential[] Credential) { return Channel.SetCredential(Credential); }
        public string GetAreaList(System.Nullable<int> Limit, string StartReference, out Area[] Area) { return Channel.GetAreaList(Limit, StartReference, out Area); }
        public Area[] GetArea(string[] Token) { return Channel.GetArea(Token); }
        public void RemoveArea(string[] Token) { Channel.RemoveArea(Token); }
        public string[] SetArea(Area[] Area) { return Channel.SetArea(Area); }
        /// <summary>
        /// The statistics object is returned as the channel deserialized it, with its two counts.
        /// </summary>
        public CredentialStatistics GetCredentialStatistics() { return Channel.GetCredentialStatistics(); }
        public void SetAntipassbackData(AntipassbackData[] AntipassbackData) { Channel.SetAntipassbackData(AntipassbackData); }
        /// <summary>
        /// The credential token is passed through unchanged as a single string.
        /// </summary>
        public void ResetAntipassbackViolation(string CredentialToken) { Channel.ResetAntipassbackViolation(CredentialToken); }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetCredentialListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/pacs", IsWrapped=true)]
    public partial class GetCredentialListResponse {
        /// <summary>
        /// IsWrapped puts both members inside one GetCredentialListResponse element. Order 0 and
        /// Order 1 place NextStartReference before the credentials in that body.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=0)]
        public string NextStartReference;
        /// <summary>
        /// XmlElementAttribute makes each credential a repeated Credential element directly inside
        /// the wrapper, not a child of an array element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("Credential")]
        public Credential[] Credential;
    }
}
