#pragma warning disable 1591

namespace DalleMex.PACSAxisService {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/pacs", ConfigurationName="PACSAxisService.PACSAxisPort")]
    public interface PACSAxisPort {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAccessControllerConfigurationListResponse GetAccessControllerConfigurationList(GetAccessControllerConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerConfigurationList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessControllerConfigurationListResponse> GetAccessControllerConfigurationListAsync(GetAccessControllerConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessControllerConfiguration")]
        GetAccessControllerConfigurationResponse GetAccessControllerConfiguration(GetAccessControllerConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessControllerConfigurationResponse> GetAccessControllerConfigurationAsync(GetAccessControllerConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessControllerConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetAccessControllerConfigurationResponse SetAccessControllerConfiguration(SetAccessControllerConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessControllerConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAccessControllerConfigurationResponse> SetAccessControllerConfigurationAsync(SetAccessControllerConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessControllerConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveAccessControllerConfigurationResponse RemoveAccessControllerConfiguration(RemoveAccessControllerConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessControllerConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveAccessControllerConfigurationResponse> RemoveAccessControllerConfigurationAsync(RemoveAccessControllerConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialStatistics", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="CredentialStatistics")]
        CredentialStatistics GetCredentialStatistics();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialStatistics", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="CredentialStatistics")]
        System.Threading.Tasks.Task<CredentialStatistics> GetCredentialStatisticsAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetMasterDBState", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetMasterDBStateResponse GetMasterDBState(GetMasterDBStateRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetMasterDBState", ReplyAction="*")]
        System.Threading.Tasks.Task<GetMasterDBStateResponse> GetMasterDBStateAsync(GetMasterDBStateRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ReOpenMasterDB", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        void ReOpenMasterDB(bool Delete, string Path, string EncryptionKey);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ReOpenMasterDB", ReplyAction="*")]
        System.Threading.Tasks.Task ReOpenMasterDBAsync(bool Delete, string Path, string EncryptionKey);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAccessControllerInfoListResponse GetAccessControllerInfoList(GetAccessControllerInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessControllerInfoListResponse> GetAccessControllerInfoListAsync(GetAccessControllerInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessControllerInfo")]
        GetAccessControllerInfoResponse GetAccessControllerInfo(GetAccessControllerInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessControllerInfoResponse> GetAccessControllerInfoAsync(GetAccessControllerInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAccessControllerListResponse GetAccessControllerList(GetAccessControllerListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessControllerList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessControllerListResponse> GetAccessControllerListAsync(GetAccessControllerListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessController", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessController")]
        GetAccessControllerResponse GetAccessController(GetAccessControllerRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessController", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessControllerResponse> GetAccessControllerAsync(GetAccessControllerRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessController", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetAccessControllerResponse SetAccessController(SetAccessControllerRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessController", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAccessControllerResponse> SetAccessControllerAsync(SetAccessControllerRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessController", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveAccessControllerResponse RemoveAccessController(RemoveAccessControllerRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessController", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveAccessControllerResponse> RemoveAccessControllerAsync(RemoveAccessControllerRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetStandardAttributeList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Attribute")]
        GetStandardAttributeListResponse GetStandardAttributeList(GetStandardAttributeListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetStandardAttributeList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetStandardAttributeListResponse> GetStandardAttributeListAsync(GetStandardAttributeListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetVendorAttributeList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Attribute")]
        GetVendorAttributeListResponse GetVendorAttributeList(GetVendorAttributeListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetVendorAttributeList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetVendorAttributeListResponse> GetVendorAttributeListAsync(GetVendorAttributeListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/VerifyRequest", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        VerifyRequestResponse VerifyRequest(VerifyRequestRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/VerifyRequest", ReplyAction="*")]
        System.Threading.Tasks.Task<VerifyRequestResponse> VerifyRequestAsync(VerifyRequestRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RequestAccess", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RequestAccessResponse RequestAccess(RequestAccessRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RequestAccess", ReplyAction="*")]
        System.Threading.Tasks.Task<RequestAccessResponse> RequestAccessAsync(RequestAccessRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetCredentialInfoListResponse GetCredentialInfoList(GetCredentialInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetCredentialInfoListResponse> GetCredentialInfoListAsync(GetCredentialInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="CredentialInfo")]
        GetCredentialInfoResponse GetCredentialInfo(GetCredentialInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<GetCredentialInfoResponse> GetCredentialInfoAsync(GetCredentialInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/EnableCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        void EnableCredential(string Token);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/EnableCredential", ReplyAction="*")]
        System.Threading.Tasks.Task EnableCredentialAsync(string Token);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/DisableCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        void DisableCredential(string Token, CredentialStatusEnum Status);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/DisableCredential", ReplyAction="*")]
        System.Threading.Tasks.Task DisableCredentialAsync(string Token, CredentialStatusEnum Status);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetCredentialListResponse GetCredentialList(GetCredentialListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetCredentialListResponse> GetCredentialListAsync(GetCredentialListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Credential")]
        GetCredentialResponse GetCredential(GetCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredential", ReplyAction="*")]
        System.Threading.Tasks.Task<GetCredentialResponse> GetCredentialAsync(GetCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetCredentialResponse SetCredential(SetCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetCredential", ReplyAction="*")]
        System.Threading.Tasks.Task<SetCredentialResponse> SetCredentialAsync(SetCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveCredential", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveCredentialResponse RemoveCredential(RemoveCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveCredential", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveCredentialResponse> RemoveCredentialAsync(RemoveCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAccessProfileInfoListResponse GetAccessProfileInfoList(GetAccessProfileInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessProfileInfoListResponse> GetAccessProfileInfoListAsync(GetAccessProfileInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessProfileInfo")]
        GetAccessProfileInfoResponse GetAccessProfileInfo(GetAccessProfileInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessProfileInfoResponse> GetAccessProfileInfoAsync(GetAccessProfileInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAccessProfileListResponse GetAccessProfileList(GetAccessProfileListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfileList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessProfileListResponse> GetAccessProfileListAsync(GetAccessProfileListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfile", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessProfile")]
        GetAccessProfileResponse GetAccessProfile(GetAccessProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessProfile", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessProfileResponse> GetAccessProfileAsync(GetAccessProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessProfile", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetAccessProfileResponse SetAccessProfile(SetAccessProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessProfile", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAccessProfileResponse> SetAccessProfileAsync(SetAccessProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessProfile", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveAccessProfileResponse RemoveAccessProfile(RemoveAccessProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessProfile", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveAccessProfileResponse> RemoveAccessProfileAsync(RemoveAccessProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAuthenticationProfileInfoListResponse GetAuthenticationProfileInfoList(GetAuthenticationProfileInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAuthenticationProfileInfoListResponse> GetAuthenticationProfileInfoListAsync(GetAuthenticationProfileInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AuthenticationProfileInfo")]
        GetAuthenticationProfileInfoResponse GetAuthenticationProfileInfo(GetAuthenticationProfileInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAuthenticationProfileInfoResponse> GetAuthenticationProfileInfoAsync(GetAuthenticationProfileInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAuthenticationProfileListResponse GetAuthenticationProfileList(GetAuthenticationProfileListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfileList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAuthenticationProfileListResponse> GetAuthenticationProfileListAsync(GetAuthenticationProfileListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfile", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AuthenticationProfile")]
        GetAuthenticationProfileResponse GetAuthenticationProfile(GetAuthenticationProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAuthenticationProfile", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAuthenticationProfileResponse> GetAuthenticationProfileAsync(GetAuthenticationProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAuthenticationProfile", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetAuthenticationProfileResponse SetAuthenticationProfile(SetAuthenticationProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAuthenticationProfile", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAuthenticationProfileResponse> SetAuthenticationProfileAsync(SetAuthenticationProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAuthenticationProfile", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveAuthenticationProfileResponse RemoveAuthenticationProfile(RemoveAuthenticationProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAuthenticationProfile", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveAuthenticationProfileResponse> RemoveAuthenticationProfileAsync(RemoveAuthenticationProfileRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetIdMatchOperators", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IdMatchOperator")]
        GetIdMatchOperatorsResponse GetIdMatchOperators(GetIdMatchOperatorsRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetIdMatchOperators", ReplyAction="*")]
        System.Threading.Tasks.Task<GetIdMatchOperatorsResponse> GetIdMatchOperatorsAsync(GetIdMatchOperatorsRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessPointList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAccessPointListResponse GetAccessPointList(GetAccessPointListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessPointList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessPointListResponse> GetAccessPointListAsync(GetAccessPointListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessPoint")]
        GetAccessPointResponse GetAccessPoint(GetAccessPointRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAccessPoint", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAccessPointResponse> GetAccessPointAsync(GetAccessPointRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetAccessPointResponse SetAccessPoint(SetAccessPointRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAccessPoint", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAccessPointResponse> SetAccessPointAsync(SetAccessPointRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveAccessPointResponse RemoveAccessPoint(RemoveAccessPointRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveAccessPoint", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveAccessPointResponse> RemoveAccessPointAsync(RemoveAccessPointRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveArea", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveAreaResponse RemoveArea(RemoveAreaRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/RemoveArea", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveAreaResponse> RemoveAreaAsync(RemoveAreaRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetArea", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetAreaResponse SetArea(SetAreaRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetArea", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAreaResponse> SetAreaAsync(SetAreaRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAreaList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAreaListResponse GetAreaList(GetAreaListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAreaList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAreaListResponse> GetAreaListAsync(GetAreaListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetArea", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Area")]
        GetAreaResponse GetArea(GetAreaRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetArea", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAreaResponse> GetAreaAsync(GetAreaRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ResetAntipassbackViolation", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        void ResetAntipassbackViolation(string CredentialToken);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ResetAntipassbackViolation", ReplyAction="*")]
        System.Threading.Tasks.Task ResetAntipassbackViolationAsync(string CredentialToken);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ResetAllAntipassbackViolations", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        void ResetAllAntipassbackViolations();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/ResetAllAntipassbackViolations", ReplyAction="*")]
        System.Threading.Tasks.Task ResetAllAntipassbackViolationsAsync();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAntipassbackDataList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetAntipassbackDataListResponse GetAntipassbackDataList(GetAntipassbackDataListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetAntipassbackDataList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetAntipassbackDataListResponse> GetAntipassbackDataListAsync(GetAntipassbackDataListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAntipassbackData", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        SetAntipassbackDataResponse SetAntipassbackData(SetAntipassbackDataRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/SetAntipassbackData", ReplyAction="*")]
        System.Threading.Tasks.Task<SetAntipassbackDataResponse> SetAntipassbackDataAsync(SetAntipassbackDataRequest request);
    }
}

#pragma warning restore 1591
