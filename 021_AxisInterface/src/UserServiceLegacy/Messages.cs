// Message contracts of the UserServiceLegacy proxy and its client, with the operations that the controllers call.
namespace AxisInterface.UserServiceLegacy {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoList", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserInfoListRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoListResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserInfoListResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfo", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserInfoRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserInfoResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserList", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserListRequest {
        /// <summary>
        /// Order 0 makes Limit the first element inside the GetUserList wrapper, ahead of
        /// StartReference. GetUserList below fills it straight from its Limit argument.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl", Order=0)]
        public System.Nullable<int> Limit;
        /// <summary>
        /// Second element of the request body. UserPortClient.GetUserList copies its StartReference
        /// argument here unchanged.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl", Order=1)]
        public string StartReference;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserListResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserListResponse {
        /// <summary>
        /// First element of the response body. UserPortClient.GetUserList returns this value as its
        /// string result.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl", Order=0)]
        public string NextStartReference;
        /// <summary>
        /// XmlElementAttribute("User") writes each user as its own repeated User element directly
        /// in the body, with no wrapping array element. GetUserList hands the array to its caller
        /// through the out parameter.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("User")]
        public User[] User;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUser", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="SetUser", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class SetUserRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="SetUserResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class SetUserResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveUser", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class RemoveUserRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveUserResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class RemoveUserResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoByCredentialToken", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserInfoByCredentialTokenRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoByCredentialTokenResponse", WrapperNamespace="http://www.onvif.org/ver10/user/wsdl", IsWrapped=true)]
    public partial class GetUserInfoByCredentialTokenResponse {
    }

    public partial class UserPortClient : System.ServiceModel.ClientBase<UserPort> {
        /// <summary>
        /// Takes the binding and endpoint from the caller and passes them to ClientBase, so the
        /// proxy needs no endpoint entry in a configuration file.
        /// </summary>
        public UserPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Hides the message contract from callers. It builds one GetUserListRequest from the two
        /// arguments and calls the service once through Channel. It then splits the reply: the
        /// users go out through the out parameter and NextStartReference is the return value.
        /// </summary>
        public string GetUserList(System.Nullable<int> Limit, string StartReference, out User[] User) { var r = Channel.GetUserList(new GetUserListRequest { Limit = Limit, StartReference = StartReference }); User = r.User; return r.NextStartReference; }
    }
}
