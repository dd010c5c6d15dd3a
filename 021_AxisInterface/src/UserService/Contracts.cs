// Service contract and message contracts of the UserService proxy that its client uses (rebuilt from the client).
namespace AxisInterface.UserService {

    /// <summary>
    /// Unlike the schedule contracts, XmlSerializerFormat with SupportFaults is placed on each
    /// operation rather than on the interface, which gives the same serializer choice one operation
    /// at a time.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/pacs")]
    public interface UserAxisPort {
        /// <summary>
        /// Wrapped request and response message contracts, so the reply's action header is not
        /// checked, as ReplyAction is set to *.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/GetUserInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetUserInfoListResponse GetUserInfoList(GetUserInfoListRequest request);
        /// <summary>
        /// Takes a GetUserInfoRequest holding Token strings and returns a GetUserInfoResponse with
        /// a UserInfo array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/GetUserInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetUserInfoResponse GetUserInfo(GetUserInfoRequest request);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/GetUserList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetUserListResponse GetUserList(GetUserListRequest request);
        /// <summary>
        /// The request names users by Token and the reply returns the matching User entries in a
        /// flat User array.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/GetUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetUserResponse GetUser(GetUserRequest request);
        /// <summary>
        /// Sends a User array and receives a Token array in SetUserResponse.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/SetUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetUserResponse SetUser(SetUserRequest request);
        /// <summary>
        /// RemoveUserResponse declares no members, so a return without a fault is the only sign of
        /// success.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/RemoveUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveUserResponse RemoveUser(RemoveUserRequest request);
        /// <summary>
        /// Takes one CredentialToken string yet returns a UserInfo array in its response.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/GetUserInfoByCredentialToken", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetUserInfoByCredentialTokenResponse GetUserInfoByCredentialToken(GetUserInfoByCredentialTokenRequest request);
        /// <summary>
        /// Has no request contract and returns ServiceCapabilities directly rather than through a
        /// response wrapper.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/pacs/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        ServiceCapabilities GetServiceCapabilities();
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfo", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class GetUserInfoRequest {
        /// <summary>
        /// XmlElement on the array puts one Token element per entry directly inside the GetUserInfo
        /// wrapper, with no list element around them.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoResponse", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class GetUserInfoResponse {
        /// <summary>
        /// Flat repeated UserInfo elements, read back into this array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("UserInfo")]
        public UserInfo[] UserInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUser", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class GetUserRequest {
        /// <summary>
        /// Repeated Token elements inside the GetUser wrapper, one for each requested user.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserResponse", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class GetUserResponse {
        /// <summary>
        /// Read from repeated User elements directly under GetUserResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("User")]
        public User[] User;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetUser", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class SetUserRequest {
        /// <summary>
        /// Each User in the array becomes its own User element inside SetUser.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("User")]
        public User[] User;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetUserResponse", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class SetUserResponse {
        /// <summary>
        /// Tokens returned in the reply, one Token element each.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveUser", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class RemoveUserRequest {
        /// <summary>
        /// Names the users to remove; every token becomes a separate Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveUserResponse", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class RemoveUserResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoByCredentialToken", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class GetUserInfoByCredentialTokenRequest {
        /// <summary>
        /// A single string rather than an array, sent as one CredentialToken element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        public string CredentialToken;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetUserInfoByCredentialTokenResponse", WrapperNamespace="http://www.onvif.org/ver10/pacs", IsWrapped=true)]
    public partial class GetUserInfoByCredentialTokenResponse {
        /// <summary>
        /// Same flat UserInfo layout as in GetUserInfoResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/pacs", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("UserInfo")]
        public UserInfo[] UserInfo;
    }
}
