namespace DalleMex.PACSAxisService {
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class PACSAxisPortClient : System.ServiceModel.ClientBase<DalleMex.PACSAxisService.PACSAxisPort>, DalleMex.PACSAxisService.PACSAxisPort {
        
        /// <remarks/>
        public PACSAxisPortClient() {
        }
        
        /// <remarks/>
        public PACSAxisPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        /// <remarks/>
        public PACSAxisPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public PACSAxisPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public PACSAxisPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessControllerConfigurationListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerConfigurationList(DalleMex.PACSAxisService.GetAccessControllerConfigurationListRequest request) {
            return base.Channel.GetAccessControllerConfigurationList(request);
        }

        public DalleMex.PACSAxisService.CredentialStatistics GetCredentialStatistics() {
            return base.Channel.GetCredentialStatistics();
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.CredentialStatistics> GetCredentialStatisticsAsync() {
            return base.Channel.GetCredentialStatisticsAsync();
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetMasterDBStateResponse DalleMex.PACSAxisService.PACSAxisPort.GetMasterDBState(DalleMex.PACSAxisService.GetMasterDBStateRequest request) {
            return base.Channel.GetMasterDBState(request);
        }
        
        /// <remarks/>
        public int GetMasterDBState(out int NbrFreePages, out int SizeOnDisk) {
            DalleMex.PACSAxisService.GetMasterDBStateRequest inValue = new DalleMex.PACSAxisService.GetMasterDBStateRequest();
            DalleMex.PACSAxisService.GetMasterDBStateResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetMasterDBState(inValue);
            NbrFreePages = retVal.NbrFreePages;
            SizeOnDisk = retVal.SizeOnDisk;
            return retVal.NbrTotalPages;
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetMasterDBStateResponse> GetMasterDBStateAsync(DalleMex.PACSAxisService.GetMasterDBStateRequest request) {
            return base.Channel.GetMasterDBStateAsync(request);
        }
        
        /// <remarks/>
        public void ReOpenMasterDB(bool Delete, string Path, string EncryptionKey) {
            base.Channel.ReOpenMasterDB(Delete, Path, EncryptionKey);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task ReOpenMasterDBAsync(bool Delete, string Path, string EncryptionKey) {
            return base.Channel.ReOpenMasterDBAsync(Delete, Path, EncryptionKey);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessControllerInfoListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerInfoList(DalleMex.PACSAxisService.GetAccessControllerInfoListRequest request) {
            return base.Channel.GetAccessControllerInfoList(request);
        }
        
        /// <remarks/>
        public string GetAccessControllerInfoList(int Limit, string StartReference, out DalleMex.PACSAxisService.AccessControllerInfo[] AccessControllerInfo) {
            DalleMex.PACSAxisService.GetAccessControllerInfoListRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAccessControllerInfoListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerInfoList(inValue);
            AccessControllerInfo = retVal.AccessControllerInfo;
            return retVal.NextStartReference;
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerInfoListResponse> GetAccessControllerInfoListAsync(DalleMex.PACSAxisService.GetAccessControllerInfoListRequest request) {
            return base.Channel.GetAccessControllerInfoListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessControllerInfoResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerInfo(DalleMex.PACSAxisService.GetAccessControllerInfoRequest request) {
            return base.Channel.GetAccessControllerInfo(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.AccessControllerInfo[] GetAccessControllerInfo(string[] Token) {
            DalleMex.PACSAxisService.GetAccessControllerInfoRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerInfo(inValue).AccessControllerInfo;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerInfoResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerInfoAsync(DalleMex.PACSAxisService.GetAccessControllerInfoRequest request) {
            return base.Channel.GetAccessControllerInfoAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerInfoResponse> GetAccessControllerInfoAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAccessControllerInfoRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerInfoAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessControllerListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerList(DalleMex.PACSAxisService.GetAccessControllerListRequest request) {
            return base.Channel.GetAccessControllerList(request);
        }
        
        /// <remarks/>
        public string GetAccessControllerList(System.Nullable<int> Limit, string StartReference, out DalleMex.PACSAxisService.AccessController[] AccessController) {
            DalleMex.PACSAxisService.GetAccessControllerListRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAccessControllerListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerList(inValue);
            AccessController = retVal.AccessController;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerListResponse> GetAccessControllerListAsync(DalleMex.PACSAxisService.GetAccessControllerListRequest request) {
            return base.Channel.GetAccessControllerListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessControllerResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessController(DalleMex.PACSAxisService.GetAccessControllerRequest request) {
            return base.Channel.GetAccessController(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.AccessController[] GetAccessController(string[] Token) {
            DalleMex.PACSAxisService.GetAccessControllerRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessController(inValue).AccessController;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerAsync(DalleMex.PACSAxisService.GetAccessControllerRequest request) {
            return base.Channel.GetAccessControllerAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerResponse> GetAccessControllerAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAccessControllerRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAccessControllerResponse DalleMex.PACSAxisService.PACSAxisPort.SetAccessController(DalleMex.PACSAxisService.SetAccessControllerRequest request) {
            return base.Channel.SetAccessController(request);
        }
        
        /// <remarks/>
        public string[] SetAccessController(DalleMex.PACSAxisService.AccessController[] AccessController) {
            DalleMex.PACSAxisService.SetAccessControllerRequest inValue = new DalleMex.PACSAxisService.SetAccessControllerRequest();
            inValue.AccessController = AccessController;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessController(inValue).Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessControllerResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAccessControllerAsync(DalleMex.PACSAxisService.SetAccessControllerRequest request) {
            return base.Channel.SetAccessControllerAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessControllerResponse> SetAccessControllerAsync(DalleMex.PACSAxisService.AccessController[] AccessController) {
            DalleMex.PACSAxisService.SetAccessControllerRequest inValue = new DalleMex.PACSAxisService.SetAccessControllerRequest();
            inValue.AccessController = AccessController;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessControllerAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveAccessControllerResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessController(DalleMex.PACSAxisService.RemoveAccessControllerRequest request) {
            return base.Channel.RemoveAccessController(request);
        }
        
        /// <remarks/>
        public void RemoveAccessController(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessControllerRequest inValue = new DalleMex.PACSAxisService.RemoveAccessControllerRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessController(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessControllerResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessControllerAsync(DalleMex.PACSAxisService.RemoveAccessControllerRequest request) {
            return base.Channel.RemoveAccessControllerAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessControllerResponse> RemoveAccessControllerAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessControllerRequest inValue = new DalleMex.PACSAxisService.RemoveAccessControllerRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessControllerAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveAccessControllerConfigurationResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessControllerConfiguration(DalleMex.PACSAxisService.RemoveAccessControllerConfigurationRequest request) {
            return base.Channel.RemoveAccessControllerConfiguration(request);
        }
        
        /// <remarks/>
        public void RemoveAccessControllerConfiguration(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessControllerConfigurationRequest inValue = new DalleMex.PACSAxisService.RemoveAccessControllerConfigurationRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessControllerConfiguration(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessControllerConfigurationResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessControllerConfigurationAsync(DalleMex.PACSAxisService.RemoveAccessControllerConfigurationRequest request) {
            return base.Channel.RemoveAccessControllerConfigurationAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessControllerConfigurationResponse> RemoveAccessControllerConfigurationAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessControllerConfigurationRequest inValue = new DalleMex.PACSAxisService.RemoveAccessControllerConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessControllerConfigurationAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAccessControllerConfigurationResponse DalleMex.PACSAxisService.PACSAxisPort.SetAccessControllerConfiguration(DalleMex.PACSAxisService.SetAccessControllerConfigurationRequest request) {
            return base.Channel.SetAccessControllerConfiguration(request);
        }

        /// <remarks/>
        public string[] SetAccessControllerConfiguration(DalleMex.PACSAxisService.AccessControllerConfiguration[] AccessControllerConfiguration) {
            DalleMex.PACSAxisService.SetAccessControllerConfigurationRequest inValue = new DalleMex.PACSAxisService.SetAccessControllerConfigurationRequest();
            inValue.AccessControllerConfiguration = AccessControllerConfiguration;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessControllerConfiguration(inValue).Token;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessControllerConfigurationResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAccessControllerConfigurationAsync(DalleMex.PACSAxisService.SetAccessControllerConfigurationRequest request) {
            return base.Channel.SetAccessControllerConfigurationAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessControllerConfigurationResponse> SetAccessControllerConfigurationAsync(DalleMex.PACSAxisService.AccessControllerConfiguration[] AccessControllerConfiguration) {
            DalleMex.PACSAxisService.SetAccessControllerConfigurationRequest inValue = new DalleMex.PACSAxisService.SetAccessControllerConfigurationRequest();
            inValue.AccessControllerConfiguration = AccessControllerConfiguration;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessControllerConfigurationAsync(inValue);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerConfigurationListResponse> GetAccessControllerConfigurationListAsync(DalleMex.PACSAxisService.GetAccessControllerConfigurationListRequest request) {
            return base.Channel.GetAccessControllerConfigurationListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessControllerConfigurationResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerConfiguration(DalleMex.PACSAxisService.GetAccessControllerConfigurationRequest request) {
            return base.Channel.GetAccessControllerConfiguration(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.AccessControllerConfiguration[] GetAccessControllerConfiguration(string[] Token) {
            DalleMex.PACSAxisService.GetAccessControllerConfigurationRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerConfiguration(inValue).AccessControllerConfiguration;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerConfigurationResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAccessControllerConfigurationAsync(DalleMex.PACSAxisService.GetAccessControllerConfigurationRequest request) {
            return base.Channel.GetAccessControllerConfigurationAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessControllerConfigurationResponse> GetAccessControllerConfigurationAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAccessControllerConfigurationRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerConfigurationAsync(inValue);
        }

        /// <remarks/>
        public string GetAccessControllerConfigurationList(int Limit, string StartReference, out DalleMex.PACSAxisService.AccessControllerConfiguration[] AccessControllerConfiguration) {
            DalleMex.PACSAxisService.GetAccessControllerConfigurationListRequest inValue = new DalleMex.PACSAxisService.GetAccessControllerConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAccessControllerConfigurationListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessControllerConfigurationList(inValue);
            AccessControllerConfiguration = retVal.AccessControllerConfiguration;
            return retVal.NextStartReference;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetStandardAttributeListResponse DalleMex.PACSAxisService.PACSAxisPort.GetStandardAttributeList(DalleMex.PACSAxisService.GetStandardAttributeListRequest request) {
            return base.Channel.GetStandardAttributeList(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.Attribute[] GetStandardAttributeList() {
            DalleMex.PACSAxisService.GetStandardAttributeListRequest inValue = new DalleMex.PACSAxisService.GetStandardAttributeListRequest();
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetStandardAttributeList(inValue).Attribute;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetStandardAttributeListResponse> DalleMex.PACSAxisService.PACSAxisPort.GetStandardAttributeListAsync(DalleMex.PACSAxisService.GetStandardAttributeListRequest request) {
            return base.Channel.GetStandardAttributeListAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetStandardAttributeListResponse> GetStandardAttributeListAsync() {
            DalleMex.PACSAxisService.GetStandardAttributeListRequest inValue = new DalleMex.PACSAxisService.GetStandardAttributeListRequest();
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetStandardAttributeListAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetVendorAttributeListResponse DalleMex.PACSAxisService.PACSAxisPort.GetVendorAttributeList(DalleMex.PACSAxisService.GetVendorAttributeListRequest request) {
            return base.Channel.GetVendorAttributeList(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.Attribute[] GetVendorAttributeList() {
            DalleMex.PACSAxisService.GetVendorAttributeListRequest inValue = new DalleMex.PACSAxisService.GetVendorAttributeListRequest();
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetVendorAttributeList(inValue).Attribute;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetVendorAttributeListResponse> DalleMex.PACSAxisService.PACSAxisPort.GetVendorAttributeListAsync(DalleMex.PACSAxisService.GetVendorAttributeListRequest request) {
            return base.Channel.GetVendorAttributeListAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetVendorAttributeListResponse> GetVendorAttributeListAsync() {
            DalleMex.PACSAxisService.GetVendorAttributeListRequest inValue = new DalleMex.PACSAxisService.GetVendorAttributeListRequest();
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetVendorAttributeListAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.VerifyRequestResponse DalleMex.PACSAxisService.PACSAxisPort.VerifyRequest(DalleMex.PACSAxisService.VerifyRequestRequest request) {
            return base.Channel.VerifyRequest(request);
        }
        
        /// <remarks/>
        public bool VerifyRequest(string Token, DalleMex.PACSAxisService.IdData[] IdData, string SourceToken, string TargetToken, string Action, DalleMex.PACSAxisService.NameValue[] Environment, out string Reason) {
            DalleMex.PACSAxisService.VerifyRequestRequest inValue = new DalleMex.PACSAxisService.VerifyRequestRequest();
            inValue.Token = Token;
            inValue.IdData = IdData;
            inValue.SourceToken = SourceToken;
            inValue.TargetToken = TargetToken;
            inValue.Action = Action;
            inValue.Environment = Environment;
            DalleMex.PACSAxisService.VerifyRequestResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).VerifyRequest(inValue);
            Reason = retVal.Reason;
            return retVal.AccessGranted;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.VerifyRequestResponse> VerifyRequestAsync(DalleMex.PACSAxisService.VerifyRequestRequest request) {
            return base.Channel.VerifyRequestAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RequestAccessResponse DalleMex.PACSAxisService.PACSAxisPort.RequestAccess(DalleMex.PACSAxisService.RequestAccessRequest request) {
            return base.Channel.RequestAccess(request);
        }
        
        /// <remarks/>
        public bool RequestAccess(string Token, DalleMex.PACSAxisService.IdData[] IdData, string SourceToken, string TargetToken, string Action, DalleMex.PACSAxisService.NameValue[] Environment, out string Reason) {
            DalleMex.PACSAxisService.RequestAccessRequest inValue = new DalleMex.PACSAxisService.RequestAccessRequest();
            inValue.Token = Token;
            inValue.IdData = IdData;
            inValue.SourceToken = SourceToken;
            inValue.TargetToken = TargetToken;
            inValue.Action = Action;
            inValue.Environment = Environment;
            DalleMex.PACSAxisService.RequestAccessResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RequestAccess(inValue);
            Reason = retVal.Reason;
            return retVal.AccessGranted;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RequestAccessResponse> RequestAccessAsync(DalleMex.PACSAxisService.RequestAccessRequest request) {
            return base.Channel.RequestAccessAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetCredentialInfoListResponse DalleMex.PACSAxisService.PACSAxisPort.GetCredentialInfoList(DalleMex.PACSAxisService.GetCredentialInfoListRequest request) {
            return base.Channel.GetCredentialInfoList(request);
        }
        
        /// <remarks/>
        public string GetCredentialInfoList(int Limit, string StartReference, out DalleMex.PACSAxisService.CredentialInfo[] CredentialInfo) {
            DalleMex.PACSAxisService.GetCredentialInfoListRequest inValue = new DalleMex.PACSAxisService.GetCredentialInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetCredentialInfoListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetCredentialInfoList(inValue);
            CredentialInfo = retVal.CredentialInfo;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetCredentialInfoListResponse> GetCredentialInfoListAsync(DalleMex.PACSAxisService.GetCredentialInfoListRequest request) {
            return base.Channel.GetCredentialInfoListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetCredentialInfoResponse DalleMex.PACSAxisService.PACSAxisPort.GetCredentialInfo(DalleMex.PACSAxisService.GetCredentialInfoRequest request) {
            return base.Channel.GetCredentialInfo(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.CredentialInfo[] GetCredentialInfo(string[] Token) {
            DalleMex.PACSAxisService.GetCredentialInfoRequest inValue = new DalleMex.PACSAxisService.GetCredentialInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetCredentialInfo(inValue).CredentialInfo;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetCredentialInfoResponse> DalleMex.PACSAxisService.PACSAxisPort.GetCredentialInfoAsync(DalleMex.PACSAxisService.GetCredentialInfoRequest request) {
            return base.Channel.GetCredentialInfoAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetCredentialInfoResponse> GetCredentialInfoAsync(string[] Token) {
            DalleMex.PACSAxisService.GetCredentialInfoRequest inValue = new DalleMex.PACSAxisService.GetCredentialInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetCredentialInfoAsync(inValue);
        }
        
        /// <remarks/>
        public void EnableCredential(string Token) {
            base.Channel.EnableCredential(Token);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task EnableCredentialAsync(string Token) {
            return base.Channel.EnableCredentialAsync(Token);
        }
        
        /// <remarks/>
        public void DisableCredential(string Token, DalleMex.PACSAxisService.CredentialStatusEnum Status) {
            base.Channel.DisableCredential(Token, Status);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task DisableCredentialAsync(string Token, DalleMex.PACSAxisService.CredentialStatusEnum Status) {
            return base.Channel.DisableCredentialAsync(Token, Status);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetCredentialListResponse DalleMex.PACSAxisService.PACSAxisPort.GetCredentialList(DalleMex.PACSAxisService.GetCredentialListRequest request) {
            return base.Channel.GetCredentialList(request);
        }
        
        /// <remarks/>
        public string GetCredentialList(System.Nullable<int> Limit, string StartReference, out DalleMex.PACSAxisService.Credential[] Credential) {
            DalleMex.PACSAxisService.GetCredentialListRequest inValue = new DalleMex.PACSAxisService.GetCredentialListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetCredentialListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetCredentialList(inValue);
            Credential = retVal.Credential;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetCredentialListResponse> GetCredentialListAsync(DalleMex.PACSAxisService.GetCredentialListRequest request) {
            return base.Channel.GetCredentialListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetCredentialResponse DalleMex.PACSAxisService.PACSAxisPort.GetCredential(DalleMex.PACSAxisService.GetCredentialRequest request) {
            return base.Channel.GetCredential(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.Credential[] GetCredential(string[] Token) {
            DalleMex.PACSAxisService.GetCredentialRequest inValue = new DalleMex.PACSAxisService.GetCredentialRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetCredential(inValue).Credential;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetCredentialResponse> DalleMex.PACSAxisService.PACSAxisPort.GetCredentialAsync(DalleMex.PACSAxisService.GetCredentialRequest request) {
            return base.Channel.GetCredentialAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetCredentialResponse> GetCredentialAsync(string[] Token) {
            DalleMex.PACSAxisService.GetCredentialRequest inValue = new DalleMex.PACSAxisService.GetCredentialRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetCredentialAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetCredentialResponse DalleMex.PACSAxisService.PACSAxisPort.SetCredential(DalleMex.PACSAxisService.SetCredentialRequest request) {
            return base.Channel.SetCredential(request);
        }
        
        /// <remarks/>
        public string[] SetCredential(DalleMex.PACSAxisService.Credential[] Credential) {
            DalleMex.PACSAxisService.SetCredentialRequest inValue = new DalleMex.PACSAxisService.SetCredentialRequest();
            inValue.Credential = Credential;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetCredential(inValue).Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetCredentialResponse> DalleMex.PACSAxisService.PACSAxisPort.SetCredentialAsync(DalleMex.PACSAxisService.SetCredentialRequest request) {
            return base.Channel.SetCredentialAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetCredentialResponse> SetCredentialAsync(DalleMex.PACSAxisService.Credential[] Credential) {
            DalleMex.PACSAxisService.SetCredentialRequest inValue = new DalleMex.PACSAxisService.SetCredentialRequest();
            inValue.Credential = Credential;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetCredentialAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveCredentialResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveCredential(DalleMex.PACSAxisService.RemoveCredentialRequest request) {
            return base.Channel.RemoveCredential(request);
        }
        
        /// <remarks/>
        public void RemoveCredential(string[] Token) {
            DalleMex.PACSAxisService.RemoveCredentialRequest inValue = new DalleMex.PACSAxisService.RemoveCredentialRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveCredential(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveCredentialResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveCredentialAsync(DalleMex.PACSAxisService.RemoveCredentialRequest request) {
            return base.Channel.RemoveCredentialAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveCredentialResponse> RemoveCredentialAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveCredentialRequest inValue = new DalleMex.PACSAxisService.RemoveCredentialRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveCredentialAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessProfileInfoListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessProfileInfoList(DalleMex.PACSAxisService.GetAccessProfileInfoListRequest request) {
            return base.Channel.GetAccessProfileInfoList(request);
        }
        
        /// <remarks/>
        public string GetAccessProfileInfoList(System.Nullable<int> Limit, string StartReference, out DalleMex.PACSAxisService.AccessProfileInfo[] AccessProfileInfo) {
            DalleMex.PACSAxisService.GetAccessProfileInfoListRequest inValue = new DalleMex.PACSAxisService.GetAccessProfileInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAccessProfileInfoListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessProfileInfoList(inValue);
            AccessProfileInfo = retVal.AccessProfileInfo;
            return retVal.NextStartReference;
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessProfileInfoListResponse> GetAccessProfileInfoListAsync(DalleMex.PACSAxisService.GetAccessProfileInfoListRequest request) {
            return base.Channel.GetAccessProfileInfoListAsync(request);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessProfileInfoResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessProfileInfo(DalleMex.PACSAxisService.GetAccessProfileInfoRequest request) {
            return base.Channel.GetAccessProfileInfo(request);
        }

        /// <remarks/>
        public DalleMex.PACSAxisService.AccessProfileInfo[] GetAccessProfileInfo(string[] Token) {
            DalleMex.PACSAxisService.GetAccessProfileInfoRequest inValue = new DalleMex.PACSAxisService.GetAccessProfileInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessProfileInfo(inValue).AccessProfileInfo;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessProfileInfoResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAccessProfileInfoAsync(DalleMex.PACSAxisService.GetAccessProfileInfoRequest request) {
            return base.Channel.GetAccessProfileInfoAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessProfileInfoResponse> GetAccessProfileInfoAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAccessProfileInfoRequest inValue = new DalleMex.PACSAxisService.GetAccessProfileInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessProfileInfoAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessProfileListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessProfileList(DalleMex.PACSAxisService.GetAccessProfileListRequest request) {
            return base.Channel.GetAccessProfileList(request);
        }

        /// <remarks/>
        public string GetAccessProfileList(System.Nullable<int> Limit, string StartReference, out DalleMex.PACSAxisService.AccessProfile[] AccessProfile) {
            DalleMex.PACSAxisService.GetAccessProfileListRequest inValue = new DalleMex.PACSAxisService.GetAccessProfileListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAccessProfileListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessProfileList(inValue);
            AccessProfile = retVal.AccessProfile;
            return retVal.NextStartReference;
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessProfileListResponse> GetAccessProfileListAsync(DalleMex.PACSAxisService.GetAccessProfileListRequest request) {
            return base.Channel.GetAccessProfileListAsync(request);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessProfileResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessProfile(DalleMex.PACSAxisService.GetAccessProfileRequest request) {
            return base.Channel.GetAccessProfile(request);
        }

        /// <remarks/>
        public DalleMex.PACSAxisService.AccessProfile[] GetAccessProfile(string[] Token) {
            DalleMex.PACSAxisService.GetAccessProfileRequest inValue = new DalleMex.PACSAxisService.GetAccessProfileRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessProfile(inValue).AccessProfile;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessProfileResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAccessProfileAsync(DalleMex.PACSAxisService.GetAccessProfileRequest request) {
            return base.Channel.GetAccessProfileAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessProfileResponse> GetAccessProfileAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAccessProfileRequest inValue = new DalleMex.PACSAxisService.GetAccessProfileRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessProfileAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAccessProfileResponse DalleMex.PACSAxisService.PACSAxisPort.SetAccessProfile(DalleMex.PACSAxisService.SetAccessProfileRequest request) {
            return base.Channel.SetAccessProfile(request);
        }

        /// <remarks/>
        public string[] SetAccessProfile(DalleMex.PACSAxisService.AccessProfile[] AccessProfile) {
            DalleMex.PACSAxisService.SetAccessProfileRequest inValue = new DalleMex.PACSAxisService.SetAccessProfileRequest();
            inValue.AccessProfile = AccessProfile;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessProfile(inValue).Token;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessProfileResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAccessProfileAsync(DalleMex.PACSAxisService.SetAccessProfileRequest request) {
            return base.Channel.SetAccessProfileAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessProfileResponse> SetAccessProfileAsync(DalleMex.PACSAxisService.AccessProfile[] AccessProfile) {
            DalleMex.PACSAxisService.SetAccessProfileRequest inValue = new DalleMex.PACSAxisService.SetAccessProfileRequest();
            inValue.AccessProfile = AccessProfile;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessProfileAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveAccessProfileResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessProfile(DalleMex.PACSAxisService.RemoveAccessProfileRequest request) {
            return base.Channel.RemoveAccessProfile(request);
        }

        /// <remarks/>
        public void RemoveAccessProfile(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessProfileRequest inValue = new DalleMex.PACSAxisService.RemoveAccessProfileRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessProfile(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessProfileResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessProfileAsync(DalleMex.PACSAxisService.RemoveAccessProfileRequest request) {
            return base.Channel.RemoveAccessProfileAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessProfileResponse> RemoveAccessProfileAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessProfileRequest inValue = new DalleMex.PACSAxisService.RemoveAccessProfileRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessProfileAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAuthenticationProfileInfoListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAuthenticationProfileInfoList(DalleMex.PACSAxisService.GetAuthenticationProfileInfoListRequest request) {
            return base.Channel.GetAuthenticationProfileInfoList(request);
        }
        
        /// <remarks/>
        public string GetAuthenticationProfileInfoList(int Limit, string StartReference, out DalleMex.PACSAxisService.AuthenticationProfileInfo[] AuthenticationProfileInfo) {
            DalleMex.PACSAxisService.GetAuthenticationProfileInfoListRequest inValue = new DalleMex.PACSAxisService.GetAuthenticationProfileInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAuthenticationProfileInfoListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAuthenticationProfileInfoList(inValue);
            AuthenticationProfileInfo = retVal.AuthenticationProfileInfo;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAuthenticationProfileInfoListResponse> GetAuthenticationProfileInfoListAsync(DalleMex.PACSAxisService.GetAuthenticationProfileInfoListRequest request) {
            return base.Channel.GetAuthenticationProfileInfoListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAuthenticationProfileInfoResponse DalleMex.PACSAxisService.PACSAxisPort.GetAuthenticationProfileInfo(DalleMex.PACSAxisService.GetAuthenticationProfileInfoRequest request) {
            return base.Channel.GetAuthenticationProfileInfo(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.AuthenticationProfileInfo[] GetAuthenticationProfileInfo(string[] Token) {
            DalleMex.PACSAxisService.GetAuthenticationProfileInfoRequest inValue = new DalleMex.PACSAxisService.GetAuthenticationProfileInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAuthenticationProfileInfo(inValue).AuthenticationProfileInfo;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAuthenticationProfileInfoResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAuthenticationProfileInfoAsync(DalleMex.PACSAxisService.GetAuthenticationProfileInfoRequest request) {
            return base.Channel.GetAuthenticationProfileInfoAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAuthenticationProfileInfoResponse> GetAuthenticationProfileInfoAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAuthenticationProfileInfoRequest inValue = new DalleMex.PACSAxisService.GetAuthenticationProfileInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAuthenticationProfileInfoAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAuthenticationProfileListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAuthenticationProfileList(DalleMex.PACSAxisService.GetAuthenticationProfileListRequest request) {
            return base.Channel.GetAuthenticationProfileList(request);
        }
        
        /// <remarks/>
        public string GetAuthenticationProfileList(System.Nullable<int> Limit, string StartReference, out DalleMex.PACSAxisService.AuthenticationProfile[] AuthenticationProfile) {
            DalleMex.PACSAxisService.GetAuthenticationProfileListRequest inValue = new DalleMex.PACSAxisService.GetAuthenticationProfileListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAuthenticationProfileListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAuthenticationProfileList(inValue);
            AuthenticationProfile = retVal.AuthenticationProfile;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAuthenticationProfileListResponse> GetAuthenticationProfileListAsync(DalleMex.PACSAxisService.GetAuthenticationProfileListRequest request) {
            return base.Channel.GetAuthenticationProfileListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAuthenticationProfileResponse DalleMex.PACSAxisService.PACSAxisPort.GetAuthenticationProfile(DalleMex.PACSAxisService.GetAuthenticationProfileRequest request) {
            return base.Channel.GetAuthenticationProfile(request);
        }

        /// <remarks/>
        public DalleMex.PACSAxisService.AuthenticationProfile[] GetAuthenticationProfile(string[] Token) {
            DalleMex.PACSAxisService.GetAuthenticationProfileRequest inValue = new DalleMex.PACSAxisService.GetAuthenticationProfileRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAuthenticationProfile(inValue).AuthenticationProfile;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAuthenticationProfileResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAuthenticationProfileAsync(DalleMex.PACSAxisService.GetAuthenticationProfileRequest request) {
            return base.Channel.GetAuthenticationProfileAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAuthenticationProfileResponse> GetAuthenticationProfileAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAuthenticationProfileRequest inValue = new DalleMex.PACSAxisService.GetAuthenticationProfileRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAuthenticationProfileAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAuthenticationProfileResponse DalleMex.PACSAxisService.PACSAxisPort.SetAuthenticationProfile(DalleMex.PACSAxisService.SetAuthenticationProfileRequest request) {
            return base.Channel.SetAuthenticationProfile(request);
        }

        /// <remarks/>
        public string[] SetAuthenticationProfile(DalleMex.PACSAxisService.AuthenticationProfile[] AuthenticationProfile) {
            DalleMex.PACSAxisService.SetAuthenticationProfileRequest inValue = new DalleMex.PACSAxisService.SetAuthenticationProfileRequest();
            inValue.AuthenticationProfile = AuthenticationProfile;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAuthenticationProfile(inValue).Token;
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAuthenticationProfileResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAuthenticationProfileAsync(DalleMex.PACSAxisService.SetAuthenticationProfileRequest request) {
            return base.Channel.SetAuthenticationProfileAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAuthenticationProfileResponse> SetAuthenticationProfileAsync(DalleMex.PACSAxisService.AuthenticationProfile[] AuthenticationProfile) {
            DalleMex.PACSAxisService.SetAuthenticationProfileRequest inValue = new DalleMex.PACSAxisService.SetAuthenticationProfileRequest();
            inValue.AuthenticationProfile = AuthenticationProfile;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAuthenticationProfileAsync(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveAuthenticationProfileResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveAuthenticationProfile(DalleMex.PACSAxisService.RemoveAuthenticationProfileRequest request) {
            return base.Channel.RemoveAuthenticationProfile(request);
        }

        /// <remarks/>
        public void RemoveAuthenticationProfile(string[] Token) {
            DalleMex.PACSAxisService.RemoveAuthenticationProfileRequest inValue = new DalleMex.PACSAxisService.RemoveAuthenticationProfileRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAuthenticationProfile(inValue);
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAuthenticationProfileResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveAuthenticationProfileAsync(DalleMex.PACSAxisService.RemoveAuthenticationProfileRequest request) {
            return base.Channel.RemoveAuthenticationProfileAsync(request);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAuthenticationProfileResponse> RemoveAuthenticationProfileAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveAuthenticationProfileRequest inValue = new DalleMex.PACSAxisService.RemoveAuthenticationProfileRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAuthenticationProfileAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetIdMatchOperatorsResponse DalleMex.PACSAxisService.PACSAxisPort.GetIdMatchOperators(DalleMex.PACSAxisService.GetIdMatchOperatorsRequest request) {
            return base.Channel.GetIdMatchOperators(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.IdMatchOperator[] GetIdMatchOperators() {
            DalleMex.PACSAxisService.GetIdMatchOperatorsRequest inValue = new DalleMex.PACSAxisService.GetIdMatchOperatorsRequest();
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetIdMatchOperators(inValue).IdMatchOperator;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetIdMatchOperatorsResponse> DalleMex.PACSAxisService.PACSAxisPort.GetIdMatchOperatorsAsync(DalleMex.PACSAxisService.GetIdMatchOperatorsRequest request) {
            return base.Channel.GetIdMatchOperatorsAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetIdMatchOperatorsResponse> GetIdMatchOperatorsAsync() {
            DalleMex.PACSAxisService.GetIdMatchOperatorsRequest inValue = new DalleMex.PACSAxisService.GetIdMatchOperatorsRequest();
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetIdMatchOperatorsAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessPointListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessPointList(DalleMex.PACSAxisService.GetAccessPointListRequest request) {
            return base.Channel.GetAccessPointList(request);
        }
        
        /// <remarks/>
        public string GetAccessPointList(System.Nullable<int> Limit, string StartReference, out DalleMex.PACSAxisService.AccessPoint[] AccessPoint) {
            DalleMex.PACSAxisService.GetAccessPointListRequest inValue = new DalleMex.PACSAxisService.GetAccessPointListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAccessPointListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessPointList(inValue);
            AccessPoint = retVal.AccessPoint;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessPointListResponse> GetAccessPointListAsync(DalleMex.PACSAxisService.GetAccessPointListRequest request) {
            return base.Channel.GetAccessPointListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAccessPointResponse DalleMex.PACSAxisService.PACSAxisPort.GetAccessPoint(DalleMex.PACSAxisService.GetAccessPointRequest request) {
            return base.Channel.GetAccessPoint(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.AccessPoint[] GetAccessPoint(string[] Token) {
            DalleMex.PACSAxisService.GetAccessPointRequest inValue = new DalleMex.PACSAxisService.GetAccessPointRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessPoint(inValue).AccessPoint;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessPointResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAccessPointAsync(DalleMex.PACSAxisService.GetAccessPointRequest request) {
            return base.Channel.GetAccessPointAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAccessPointResponse> GetAccessPointAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAccessPointRequest inValue = new DalleMex.PACSAxisService.GetAccessPointRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAccessPointAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAccessPointResponse DalleMex.PACSAxisService.PACSAxisPort.SetAccessPoint(DalleMex.PACSAxisService.SetAccessPointRequest request) {
            return base.Channel.SetAccessPoint(request);
        }
        
        /// <remarks/>
        public string[] SetAccessPoint(DalleMex.PACSAxisService.AccessPoint[] AccessPoint) {
            DalleMex.PACSAxisService.SetAccessPointRequest inValue = new DalleMex.PACSAxisService.SetAccessPointRequest();
            inValue.AccessPoint = AccessPoint;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessPoint(inValue).Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessPointResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAccessPointAsync(DalleMex.PACSAxisService.SetAccessPointRequest request) {
            return base.Channel.SetAccessPointAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAccessPointResponse> SetAccessPointAsync(DalleMex.PACSAxisService.AccessPoint[] AccessPoint) {
            DalleMex.PACSAxisService.SetAccessPointRequest inValue = new DalleMex.PACSAxisService.SetAccessPointRequest();
            inValue.AccessPoint = AccessPoint;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAccessPointAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveAccessPointResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessPoint(DalleMex.PACSAxisService.RemoveAccessPointRequest request) {
            return base.Channel.RemoveAccessPoint(request);
        }
        
        /// <remarks/>
        public void RemoveAccessPoint(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessPointRequest inValue = new DalleMex.PACSAxisService.RemoveAccessPointRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessPoint(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessPointResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveAccessPointAsync(DalleMex.PACSAxisService.RemoveAccessPointRequest request) {
            return base.Channel.RemoveAccessPointAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAccessPointResponse> RemoveAccessPointAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveAccessPointRequest inValue = new DalleMex.PACSAxisService.RemoveAccessPointRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAccessPointAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.RemoveAreaResponse DalleMex.PACSAxisService.PACSAxisPort.RemoveArea(DalleMex.PACSAxisService.RemoveAreaRequest request) {
            return base.Channel.RemoveArea(request);
        }
        
        /// <remarks/>
        public void RemoveArea(string[] Token) {
            DalleMex.PACSAxisService.RemoveAreaRequest inValue = new DalleMex.PACSAxisService.RemoveAreaRequest();
            inValue.Token = Token;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveArea(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAreaResponse> DalleMex.PACSAxisService.PACSAxisPort.RemoveAreaAsync(DalleMex.PACSAxisService.RemoveAreaRequest request) {
            return base.Channel.RemoveAreaAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.RemoveAreaResponse> RemoveAreaAsync(string[] Token) {
            DalleMex.PACSAxisService.RemoveAreaRequest inValue = new DalleMex.PACSAxisService.RemoveAreaRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).RemoveAreaAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAreaResponse DalleMex.PACSAxisService.PACSAxisPort.SetArea(DalleMex.PACSAxisService.SetAreaRequest request) {
            return base.Channel.SetArea(request);
        }
        
        /// <remarks/>
        public string[] SetArea(DalleMex.PACSAxisService.Area[] Area) {
            DalleMex.PACSAxisService.SetAreaRequest inValue = new DalleMex.PACSAxisService.SetAreaRequest();
            inValue.Area = Area;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetArea(inValue).Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAreaResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAreaAsync(DalleMex.PACSAxisService.SetAreaRequest request) {
            return base.Channel.SetAreaAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAreaResponse> SetAreaAsync(DalleMex.PACSAxisService.Area[] Area) {
            DalleMex.PACSAxisService.SetAreaRequest inValue = new DalleMex.PACSAxisService.SetAreaRequest();
            inValue.Area = Area;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAreaAsync(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAreaListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAreaList(DalleMex.PACSAxisService.GetAreaListRequest request) {
            return base.Channel.GetAreaList(request);
        }
        
        /// <remarks/>
        public string GetAreaList(int Limit, string StartReference, out DalleMex.PACSAxisService.Area[] Area) {
            DalleMex.PACSAxisService.GetAreaListRequest inValue = new DalleMex.PACSAxisService.GetAreaListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAreaListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAreaList(inValue);
            Area = retVal.Area;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAreaListResponse> GetAreaListAsync(DalleMex.PACSAxisService.GetAreaListRequest request) {
            return base.Channel.GetAreaListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAreaResponse DalleMex.PACSAxisService.PACSAxisPort.GetArea(DalleMex.PACSAxisService.GetAreaRequest request) {
            return base.Channel.GetArea(request);
        }
        
        /// <remarks/>
        public DalleMex.PACSAxisService.Area[] GetArea(string[] Token) {
            DalleMex.PACSAxisService.GetAreaRequest inValue = new DalleMex.PACSAxisService.GetAreaRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetArea(inValue).Area;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAreaResponse> DalleMex.PACSAxisService.PACSAxisPort.GetAreaAsync(DalleMex.PACSAxisService.GetAreaRequest request) {
            return base.Channel.GetAreaAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAreaResponse> GetAreaAsync(string[] Token) {
            DalleMex.PACSAxisService.GetAreaRequest inValue = new DalleMex.PACSAxisService.GetAreaRequest();
            inValue.Token = Token;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAreaAsync(inValue);
        }

        /// <remarks/>
        public void ResetAntipassbackViolation(string CredentialToken) {
            base.Channel.ResetAntipassbackViolation(CredentialToken);
        }

        /// <remarks/>
        public System.Threading.Tasks.Task ResetAntipassbackViolationAsync(string CredentialToken) {
            return base.Channel.ResetAntipassbackViolationAsync(CredentialToken);
        }

        /// <remarks/>
        public void ResetAllAntipassbackViolations() {
            base.Channel.ResetAllAntipassbackViolations();
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task ResetAllAntipassbackViolationsAsync() {
            return base.Channel.ResetAllAntipassbackViolationsAsync();
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.GetAntipassbackDataListResponse DalleMex.PACSAxisService.PACSAxisPort.GetAntipassbackDataList(DalleMex.PACSAxisService.GetAntipassbackDataListRequest request) {
            return base.Channel.GetAntipassbackDataList(request);
        }
        
        /// <remarks/>
        public string GetAntipassbackDataList(int Limit, string StartReference, out DalleMex.PACSAxisService.AntipassbackData[] AntipassbackData) {
            DalleMex.PACSAxisService.GetAntipassbackDataListRequest inValue = new DalleMex.PACSAxisService.GetAntipassbackDataListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.PACSAxisService.GetAntipassbackDataListResponse retVal = ((DalleMex.PACSAxisService.PACSAxisPort)(this)).GetAntipassbackDataList(inValue);
            AntipassbackData = retVal.AntipassbackData;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.GetAntipassbackDataListResponse> GetAntipassbackDataListAsync(DalleMex.PACSAxisService.GetAntipassbackDataListRequest request) {
            return base.Channel.GetAntipassbackDataListAsync(request);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.PACSAxisService.SetAntipassbackDataResponse DalleMex.PACSAxisService.PACSAxisPort.SetAntipassbackData(DalleMex.PACSAxisService.SetAntipassbackDataRequest request) {
            return base.Channel.SetAntipassbackData(request);
        }
        
        /// <remarks/>
        public void SetAntipassbackData(DalleMex.PACSAxisService.AntipassbackData[] AntipassbackData) {
            DalleMex.PACSAxisService.SetAntipassbackDataRequest inValue = new DalleMex.PACSAxisService.SetAntipassbackDataRequest();
            inValue.AntipassbackData = AntipassbackData;
            ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAntipassbackData(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAntipassbackDataResponse> DalleMex.PACSAxisService.PACSAxisPort.SetAntipassbackDataAsync(DalleMex.PACSAxisService.SetAntipassbackDataRequest request) {
            return base.Channel.SetAntipassbackDataAsync(request);
        }
        
        /// <remarks/>
        public System.Threading.Tasks.Task<DalleMex.PACSAxisService.SetAntipassbackDataResponse> SetAntipassbackDataAsync(DalleMex.PACSAxisService.AntipassbackData[] AntipassbackData) {
            DalleMex.PACSAxisService.SetAntipassbackDataRequest inValue = new DalleMex.PACSAxisService.SetAntipassbackDataRequest();
            inValue.AntipassbackData = AntipassbackData;
            return ((DalleMex.PACSAxisService.PACSAxisPort)(this)).SetAntipassbackDataAsync(inValue);
        }
    }
}
