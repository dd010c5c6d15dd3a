namespace AxisInterface.UserServiceLegacy {
    using System.Xml.Serialization;
    using System;
    using System.ServiceModel;
    using System.Threading.Tasks;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl", ConfigurationName="UserServiceLegacy.UserPort")]
    public interface UserPort {
        
        // CODEGEN: Generating message contract since element name Capabilities from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Capabilities")]
        UserServiceLegacy.ServiceCapabilities GetServiceCapabilities();
        
        // CODEGEN: Generating message contract since element name Capabilities from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetServiceCapabilities", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Capabilities")]
        System.Threading.Tasks.Task<UserServiceLegacy.ServiceCapabilities> GetServiceCapabilitiesAsync();
        
        // CODEGEN: Generating message contract since element name UserInfo from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        UserServiceLegacy.GetUserInfoListResponse GetUserInfoList(UserServiceLegacy.GetUserInfoListRequest request);
        
        // CODEGEN: Generating message contract since element name UserInfo from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.GetUserInfoListResponse> GetUserInfoListAsync(UserServiceLegacy.GetUserInfoListRequest request);
        
        // CODEGEN: Generating message contract since element name UserInfo from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="UserInfo")]
        UserServiceLegacy.GetUserInfoResponse GetUserInfo(UserServiceLegacy.GetUserInfoRequest request);
        
        // CODEGEN: Generating message contract since element name UserInfo from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.GetUserInfoResponse> GetUserInfoAsync(UserServiceLegacy.GetUserInfoRequest request);
        
        // CODEGEN: Generating message contract since element name User from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        UserServiceLegacy.GetUserListResponse GetUserList(UserServiceLegacy.GetUserListRequest request);
        
        // CODEGEN: Generating message contract since element name User from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserList", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.GetUserListResponse> GetUserListAsync(UserServiceLegacy.GetUserListRequest request);
        
        // CODEGEN: Generating message contract since element name User from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="User")]
        UserServiceLegacy.GetUserResponse GetUser(UserServiceLegacy.GetUserRequest request);
        
        // CODEGEN: Generating message contract since element name User from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUser", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.GetUserResponse> GetUserAsync(UserServiceLegacy.GetUserRequest request);

        // CODEGEN: Generating message contract since element name Token from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/SetUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        UserServiceLegacy.SetUserResponse SetUser(UserServiceLegacy.SetUserRequest request);

        // CODEGEN: Generating message contract since element name Token from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/SetUser", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.SetUserResponse> SetUserAsync(UserServiceLegacy.SetUserRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/RemoveUser", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        UserServiceLegacy.RemoveUserResponse RemoveUser(UserServiceLegacy.RemoveUserRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/RemoveUser", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.RemoveUserResponse> RemoveUserAsync(UserServiceLegacy.RemoveUserRequest request);
        
        // CODEGEN: Generating message contract since element name UserInfo from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserInfoByCredentialToken", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.UserServiceLegacy.DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="UserInfo")]
        UserServiceLegacy.GetUserInfoByCredentialTokenResponse GetUserInfoByCredentialToken(UserServiceLegacy.GetUserInfoByCredentialTokenRequest request);
        
        // CODEGEN: Generating message contract since element name UserInfo from namespace http://www.onvif.org/ver10/user/wsdl is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/user/wsdl/GetUserInfoByCredentialToken", ReplyAction="*")]
        System.Threading.Tasks.Task<UserServiceLegacy.GetUserInfoByCredentialTokenResponse> GetUserInfoByCredentialTokenAsync(UserServiceLegacy.GetUserInfoByCredentialTokenRequest request);
    }
}
