// Service contract and client of the PACSServiceLegacy proxy, with the operations that AxisController calls.
namespace AxisInterface.PACSServiceLegacy {

    /// <summary>
    /// This uses the same serializer settings as the PACSAxisService contract but sits under the
    /// accesscontrol namespace. Its actions and element namespaces therefore differ from that
    /// contract even where the operation names match.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface PACSPort {
        /// <summary>
        /// ReplyAction "*" accepts any reply action. The result is read from NextStartReference and
        /// the controllers from repeated AccessController elements with no wrapper. Limit is
        /// nullable, so it can be left out of the request.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/GetAccessControllerList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAccessControllerList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AccessController")] out AccessController[] AccessController);
        /// <summary>
        /// Access points here use the plain out-parameter form, not the message contract that
        /// PACSAxisService uses for the same list.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/GetAccessPointList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAccessPointList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AccessPoint")] out AccessPoint[] AccessPoint);
        /// <summary>
        /// This has the same paging shape, with the profiles read from repeated AccessProfile
        /// elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/GetAccessProfileList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAccessProfileList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AccessProfile")] out AccessProfile[] AccessProfile);
        /// <summary>
        /// This has the same paging shape, with the authentication profiles read from repeated
        /// AuthenticationProfile elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/GetAuthenticationProfileList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetAuthenticationProfileList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("AuthenticationProfile")] out AuthenticationProfile[] AuthenticationProfile);
        /// <summary>
        /// Credentials are also read through an out parameter here, and this contract declares no
        /// request or response message class for them.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/GetCredentialList", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        string GetCredentialList(System.Nullable<int> Limit, string StartReference, [System.Xml.Serialization.XmlElement("Credential")] out Credential[] Credential);
        /// <summary>
        /// The tokens go out as repeated Token elements, and the credentials are read back from
        /// Credential elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/GetCredential", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Credential")]
        Credential[] GetCredential([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        /// <summary>
        /// The Remove operations return nothing, but the call still waits for the reply, so a fault
        /// arrives as an exception.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/RemoveAccessController", ReplyAction="*")]
        void RemoveAccessController([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/RemoveAccessPoint", ReplyAction="*")]
        void RemoveAccessPoint([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/RemoveAccessProfile", ReplyAction="*")]
        void RemoveAccessProfile([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/RemoveAuthenticationProfile", ReplyAction="*")]
        void RemoveAuthenticationProfile([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/RemoveCredential", ReplyAction="*")]
        void RemoveCredential([System.Xml.Serialization.XmlElement("Token")] string[] Token);
        /// <summary>
        /// The Set operations send their items as repeated elements named after the item type and
        /// read the returned tokens from Token elements.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/SetAccessController", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAccessController([System.Xml.Serialization.XmlElement("AccessController")] AccessController[] AccessController);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/SetAccessPoint", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAccessPoint([System.Xml.Serialization.XmlElement("AccessPoint")] AccessPoint[] AccessPoint);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/SetAccessProfile", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAccessProfile([System.Xml.Serialization.XmlElement("AccessProfile")] AccessProfile[] AccessProfile);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/SetAuthenticationProfile", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetAuthenticationProfile([System.Xml.Serialization.XmlElement("AuthenticationProfile")] AuthenticationProfile[] AuthenticationProfile);
        /// <summary>
        /// The contract ends with SetCredential. It has none of the area, statistics or
        /// antipassback operations that the PACSAxisService contract offers.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/accesscontrol/wsdl/SetCredential", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        string[] SetCredential([System.Xml.Serialization.XmlElement("Credential")] Credential[] Credential);
    }

    public partial class PACSPortClient : System.ServiceModel.ClientBase<PACSPort>, PACSPort {
        /// <summary>
        /// PACSService.PACSPortClient derives from this class and passes its binding and address
        /// through here, so a change to these methods reaches both client names.
        /// </summary>
        public PACSPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Each method forwards straight to Channel with its arguments unchanged. Results, out
        /// arrays and faults come back from the channel as they are.
        /// </summary>
        public string GetAccessControllerList(System.Nullable<int> Limit, string StartReference, out AccessController[] AccessController) { return Channel.GetAccessControllerList(Limit, StartReference, out AccessController); }
        public string GetAccessPointList(System.Nullable<int> Limit, string StartReference, out AccessPoint[] AccessPoint) { return Channel.GetAccessPointList(Limit, StartReference, out AccessPoint); }
        public string GetAccessProfileList(System.Nullable<int> Limit, string StartReference, out AccessProfile[] AccessProfile) { return Channel.GetAccessProfileList(Limit, StartReference, out AccessProfile); }
        public string GetAuthenticationProfileList(System.Nullable<int> Limit, string StartReference, out AuthenticationProfile[] AuthenticationProfile) { return Channel.GetAuthenticationProfileList(Limit, StartReference, out AuthenticationProfile); }
        /// <summary>
        /// Unlike the PACSAxisService client, GetCredentialList needs no request object here,
        /// because the channel fills the out array directly.
        /// </summary>
        public string GetCredentialList(System.Nullable<int> Limit, string StartReference, out Credential[] Credential) { return Channel.GetCredentialList(Limit, StartReference, out Credential); }
        /// <summary>
        /// The token array is sent as given, and the credentials are returned as the channel read
        /// them.
        /// </summary>
        public Credential[] GetCredential(string[] Token) { return Channel.GetCredential(Token); }
        /// <summary>
        /// The Remove methods add nothing around the channel call, so a fault from any one of them
        /// reaches the caller directly.
        /// </summary>
        public void RemoveAccessController(string[] Token) { Channel.RemoveAccessController(Token); }
        public void RemoveAccessPoint(string[] Token) { Channel.RemoveAccessPoint(Token); }
        public void RemoveAccessProfile(string[] Token) { Channel.RemoveAccessProfile(Token); }
        public void RemoveAuthenticationProfile(string[] Token) { Channel.RemoveAuthenticationProfile(Token); }
        public void RemoveCredential(string[] Token) { Channel.RemoveCredential(Token); }
        /// <summary>
        /// The Set methods return whatever tokens the channel reads back, with nothing matching
        /// them to the submitted items.
        /// </summary>
        public string[] SetAccessController(AccessController[] AccessController) { return Channel.SetAccessController(AccessController); }
        public string[] SetAccessPoint(AccessPoint[] AccessPoint) { return Channel.SetAccessPoint(AccessPoint); }
        public string[] SetAccessProfile(AccessProfile[] AccessProfile) { return Channel.SetAccessProfile(AccessProfile); }
        public string[] SetAuthenticationProfile(AuthenticationProfile[] AuthenticationProfile) { return Channel.SetAuthenticationProfile(AuthenticationProfile); }
        public string[] SetCredential(Credential[] Credential) { return Channel.SetCredential(Credential); }
    }
}
