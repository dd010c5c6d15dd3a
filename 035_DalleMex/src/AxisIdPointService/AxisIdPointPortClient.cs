namespace DalleMex.AxisIdPointService {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class AxisIdPointPortClient : System.ServiceModel.ClientBase<DalleMex.AxisIdPointService.AxisIdPointPort>, DalleMex.AxisIdPointService.AxisIdPointPort {
        
        /// <summary>
        /// Implement this partial method to configure the service endpoint.
        /// </summary>
        /// <param name="serviceEndpoint">The endpoint to configure</param>
        /// <param name="clientCredentials">The client credentials</param>
        static partial void ConfigureEndpoint(System.ServiceModel.Description.ServiceEndpoint serviceEndpoint, System.ServiceModel.Description.ClientCredentials clientCredentials);
        
        public AxisIdPointPortClient() {
        }
        
        public AxisIdPointPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public AxisIdPointPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AxisIdPointPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AxisIdPointPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointConfigurationListResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointConfigurationList(DalleMex.AxisIdPointService.GetIdPointConfigurationListRequest request) {
            return base.Channel.GetIdPointConfigurationList(request);
        }
        
        public string GetIdPointConfigurationList(System.Nullable<int> Limit, string StartReference, out DalleMex.AxisIdPointService.IdPointConfiguration[] IdPointConfiguration) {
            DalleMex.AxisIdPointService.GetIdPointConfigurationListRequest inValue = new DalleMex.AxisIdPointService.GetIdPointConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.AxisIdPointService.GetIdPointConfigurationListResponse retVal = ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfigurationList(inValue);
            IdPointConfiguration = retVal.IdPointConfiguration;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointConfigurationListResponse> GetIdPointConfigurationListAsync(DalleMex.AxisIdPointService.GetIdPointConfigurationListRequest request) {
            return base.Channel.GetIdPointConfigurationListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointConfigurationResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointConfiguration(DalleMex.AxisIdPointService.GetIdPointConfigurationRequest request) {
            return base.Channel.GetIdPointConfiguration(request);
        }
        
        public DalleMex.AxisIdPointService.IdPointConfiguration[] GetIdPointConfiguration(string[] Token) {
            DalleMex.AxisIdPointService.GetIdPointConfigurationRequest inValue = new DalleMex.AxisIdPointService.GetIdPointConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfiguration(inValue).IdPointConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointConfigurationResponse> DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointConfigurationAsync(DalleMex.AxisIdPointService.GetIdPointConfigurationRequest request) {
            return base.Channel.GetIdPointConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointConfigurationResponse> GetIdPointConfigurationAsync(string[] Token) {
            DalleMex.AxisIdPointService.GetIdPointConfigurationRequest inValue = new DalleMex.AxisIdPointService.GetIdPointConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.SetIdPointConfigurationResponse DalleMex.AxisIdPointService.AxisIdPointPort.SetIdPointConfiguration(DalleMex.AxisIdPointService.SetIdPointConfigurationRequest request) {
            return base.Channel.SetIdPointConfiguration(request);
        }
        
        public string[] SetIdPointConfiguration(DalleMex.AxisIdPointService.IdPointConfiguration[] IdPointConfiguration) {
            DalleMex.AxisIdPointService.SetIdPointConfigurationRequest inValue = new DalleMex.AxisIdPointService.SetIdPointConfigurationRequest();
            inValue.IdPointConfiguration = IdPointConfiguration;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).SetIdPointConfiguration(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.SetIdPointConfigurationResponse> DalleMex.AxisIdPointService.AxisIdPointPort.SetIdPointConfigurationAsync(DalleMex.AxisIdPointService.SetIdPointConfigurationRequest request) {
            return base.Channel.SetIdPointConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.SetIdPointConfigurationResponse> SetIdPointConfigurationAsync(DalleMex.AxisIdPointService.IdPointConfiguration[] IdPointConfiguration) {
            DalleMex.AxisIdPointService.SetIdPointConfigurationRequest inValue = new DalleMex.AxisIdPointService.SetIdPointConfigurationRequest();
            inValue.IdPointConfiguration = IdPointConfiguration;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).SetIdPointConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.RemoveIdPointConfigurationResponse DalleMex.AxisIdPointService.AxisIdPointPort.RemoveIdPointConfiguration(DalleMex.AxisIdPointService.RemoveIdPointConfigurationRequest request) {
            return base.Channel.RemoveIdPointConfiguration(request);
        }
        
        public void RemoveIdPointConfiguration(string[] Token) {
            DalleMex.AxisIdPointService.RemoveIdPointConfigurationRequest inValue = new DalleMex.AxisIdPointService.RemoveIdPointConfigurationRequest();
            inValue.Token = Token;
            ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdPointConfiguration(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.RemoveIdPointConfigurationResponse> DalleMex.AxisIdPointService.AxisIdPointPort.RemoveIdPointConfigurationAsync(DalleMex.AxisIdPointService.RemoveIdPointConfigurationRequest request) {
            return base.Channel.RemoveIdPointConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.RemoveIdPointConfigurationResponse> RemoveIdPointConfigurationAsync(string[] Token) {
            DalleMex.AxisIdPointService.RemoveIdPointConfigurationRequest inValue = new DalleMex.AxisIdPointService.RemoveIdPointConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdPointConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointConfigurationInfoResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointConfigurationInfo(DalleMex.AxisIdPointService.GetIdPointConfigurationInfoRequest request) {
            return base.Channel.GetIdPointConfigurationInfo(request);
        }
        
        public DalleMex.AxisIdPointService.ConfigurationInfo[] GetIdPointConfigurationInfo(string Token) {
            DalleMex.AxisIdPointService.GetIdPointConfigurationInfoRequest inValue = new DalleMex.AxisIdPointService.GetIdPointConfigurationInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfigurationInfo(inValue).ConfigurationInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointConfigurationInfoResponse> DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointConfigurationInfoAsync(DalleMex.AxisIdPointService.GetIdPointConfigurationInfoRequest request) {
            return base.Channel.GetIdPointConfigurationInfoAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointConfigurationInfoResponse> GetIdPointConfigurationInfoAsync(string Token) {
            DalleMex.AxisIdPointService.GetIdPointConfigurationInfoRequest inValue = new DalleMex.AxisIdPointService.GetIdPointConfigurationInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfigurationInfoAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetLastCredentialResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetLastCredential(DalleMex.AxisIdPointService.GetLastCredentialRequest request) {
            return base.Channel.GetLastCredential(request);
        }
        
        public DalleMex.AxisIdPointService.IdData[] GetLastCredential(string Token) {
            DalleMex.AxisIdPointService.GetLastCredentialRequest inValue = new DalleMex.AxisIdPointService.GetLastCredentialRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetLastCredential(inValue).IdData;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetLastCredentialResponse> DalleMex.AxisIdPointService.AxisIdPointPort.GetLastCredentialAsync(DalleMex.AxisIdPointService.GetLastCredentialRequest request) {
            return base.Channel.GetLastCredentialAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetLastCredentialResponse> GetLastCredentialAsync(string Token) {
            DalleMex.AxisIdPointService.GetLastCredentialRequest inValue = new DalleMex.AxisIdPointService.GetLastCredentialRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetLastCredentialAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdDataConfigurationListResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdDataConfigurationList(DalleMex.AxisIdPointService.GetIdDataConfigurationListRequest request) {
            return base.Channel.GetIdDataConfigurationList(request);
        }
        
        public string GetIdDataConfigurationList(System.Nullable<int> Limit, string StartReference, out DalleMex.AxisIdPointService.IdDataConfiguration[] IdDataConfiguration) {
            DalleMex.AxisIdPointService.GetIdDataConfigurationListRequest inValue = new DalleMex.AxisIdPointService.GetIdDataConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.AxisIdPointService.GetIdDataConfigurationListResponse retVal = ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdDataConfigurationList(inValue);
            IdDataConfiguration = retVal.IdDataConfiguration;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdDataConfigurationListResponse> GetIdDataConfigurationListAsync(DalleMex.AxisIdPointService.GetIdDataConfigurationListRequest request) {
            return base.Channel.GetIdDataConfigurationListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdDataConfigurationResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdDataConfiguration(DalleMex.AxisIdPointService.GetIdDataConfigurationRequest request) {
            return base.Channel.GetIdDataConfiguration(request);
        }
        
        public DalleMex.AxisIdPointService.IdDataConfiguration[] GetIdDataConfiguration(string[] Token) {
            DalleMex.AxisIdPointService.GetIdDataConfigurationRequest inValue = new DalleMex.AxisIdPointService.GetIdDataConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdDataConfiguration(inValue).IdDataConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdDataConfigurationResponse> DalleMex.AxisIdPointService.AxisIdPointPort.GetIdDataConfigurationAsync(DalleMex.AxisIdPointService.GetIdDataConfigurationRequest request) {
            return base.Channel.GetIdDataConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdDataConfigurationResponse> GetIdDataConfigurationAsync(string[] Token) {
            DalleMex.AxisIdPointService.GetIdDataConfigurationRequest inValue = new DalleMex.AxisIdPointService.GetIdDataConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdDataConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.SetIdDataConfigurationResponse DalleMex.AxisIdPointService.AxisIdPointPort.SetIdDataConfiguration(DalleMex.AxisIdPointService.SetIdDataConfigurationRequest request) {
            return base.Channel.SetIdDataConfiguration(request);
        }
        
        public string[] SetIdDataConfiguration(DalleMex.AxisIdPointService.IdDataConfiguration[] IdDataConfiguration) {
            DalleMex.AxisIdPointService.SetIdDataConfigurationRequest inValue = new DalleMex.AxisIdPointService.SetIdDataConfigurationRequest();
            inValue.IdDataConfiguration = IdDataConfiguration;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).SetIdDataConfiguration(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.SetIdDataConfigurationResponse> DalleMex.AxisIdPointService.AxisIdPointPort.SetIdDataConfigurationAsync(DalleMex.AxisIdPointService.SetIdDataConfigurationRequest request) {
            return base.Channel.SetIdDataConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.SetIdDataConfigurationResponse> SetIdDataConfigurationAsync(DalleMex.AxisIdPointService.IdDataConfiguration[] IdDataConfiguration) {
            DalleMex.AxisIdPointService.SetIdDataConfigurationRequest inValue = new DalleMex.AxisIdPointService.SetIdDataConfigurationRequest();
            inValue.IdDataConfiguration = IdDataConfiguration;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).SetIdDataConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.RemoveIdDataConfigurationResponse DalleMex.AxisIdPointService.AxisIdPointPort.RemoveIdDataConfiguration(DalleMex.AxisIdPointService.RemoveIdDataConfigurationRequest request) {
            return base.Channel.RemoveIdDataConfiguration(request);
        }
        
        public void RemoveIdDataConfiguration(string[] Token) {
            DalleMex.AxisIdPointService.RemoveIdDataConfigurationRequest inValue = new DalleMex.AxisIdPointService.RemoveIdDataConfigurationRequest();
            inValue.Token = Token;
            ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdDataConfiguration(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.RemoveIdDataConfigurationResponse> DalleMex.AxisIdPointService.AxisIdPointPort.RemoveIdDataConfigurationAsync(DalleMex.AxisIdPointService.RemoveIdDataConfigurationRequest request) {
            return base.Channel.RemoveIdDataConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.RemoveIdDataConfigurationResponse> RemoveIdDataConfigurationAsync(string[] Token) {
            DalleMex.AxisIdPointService.RemoveIdDataConfigurationRequest inValue = new DalleMex.AxisIdPointService.RemoveIdDataConfigurationRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdDataConfigurationAsync(inValue);
        }
        
        public DalleMex.AxisIdPointService.IdPointFeedback GetFeedbackMessage(string Token) {
            return base.Channel.GetFeedbackMessage(Token);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.IdPointFeedback> GetFeedbackMessageAsync(string Token) {
            return base.Channel.GetFeedbackMessageAsync(Token);
        }
        
        public DalleMex.AxisIdPointService.ServiceCapabilities GetServiceCapabilities() {
            return base.Channel.GetServiceCapabilities();
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.ServiceCapabilities> GetServiceCapabilitiesAsync() {
            return base.Channel.GetServiceCapabilitiesAsync();
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointListResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointList(DalleMex.AxisIdPointService.GetIdPointListRequest request) {
            return base.Channel.GetIdPointList(request);
        }
        
        public string GetIdPointList(int Limit, string StartReference, out DalleMex.AxisIdPointService.IdPoint[] IdPoint) {
            DalleMex.AxisIdPointService.GetIdPointListRequest inValue = new DalleMex.AxisIdPointService.GetIdPointListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.AxisIdPointService.GetIdPointListResponse retVal = ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointList(inValue);
            IdPoint = retVal.IdPoint;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointListResponse> GetIdPointListAsync(DalleMex.AxisIdPointService.GetIdPointListRequest request) {
            return base.Channel.GetIdPointListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPoint(DalleMex.AxisIdPointService.GetIdPointRequest request) {
            return base.Channel.GetIdPoint(request);
        }
        
        public DalleMex.AxisIdPointService.IdPoint[] GetIdPoint(string[] Token) {
            DalleMex.AxisIdPointService.GetIdPointRequest inValue = new DalleMex.AxisIdPointService.GetIdPointRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPoint(inValue).IdPoint;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointResponse> DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointAsync(DalleMex.AxisIdPointService.GetIdPointRequest request) {
            return base.Channel.GetIdPointAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointResponse> GetIdPointAsync(string[] Token) {
            DalleMex.AxisIdPointService.GetIdPointRequest inValue = new DalleMex.AxisIdPointService.GetIdPointRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointInfoListResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointInfoList(DalleMex.AxisIdPointService.GetIdPointInfoListRequest request) {
            return base.Channel.GetIdPointInfoList(request);
        }
        
        public string GetIdPointInfoList(int Limit, string StartReference, out DalleMex.AxisIdPointService.IdPointInfo[] IdPointInfo) {
            DalleMex.AxisIdPointService.GetIdPointInfoListRequest inValue = new DalleMex.AxisIdPointService.GetIdPointInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.AxisIdPointService.GetIdPointInfoListResponse retVal = ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointInfoList(inValue);
            IdPointInfo = retVal.IdPointInfo;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointInfoListResponse> GetIdPointInfoListAsync(DalleMex.AxisIdPointService.GetIdPointInfoListRequest request) {
            return base.Channel.GetIdPointInfoListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.GetIdPointInfoResponse DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointInfo(DalleMex.AxisIdPointService.GetIdPointInfoRequest request) {
            return base.Channel.GetIdPointInfo(request);
        }
        
        public DalleMex.AxisIdPointService.IdPointInfo[] GetIdPointInfo(string[] Token) {
            DalleMex.AxisIdPointService.GetIdPointInfoRequest inValue = new DalleMex.AxisIdPointService.GetIdPointInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointInfo(inValue).IdPointInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointInfoResponse> DalleMex.AxisIdPointService.AxisIdPointPort.GetIdPointInfoAsync(DalleMex.AxisIdPointService.GetIdPointInfoRequest request) {
            return base.Channel.GetIdPointInfoAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.GetIdPointInfoResponse> GetIdPointInfoAsync(string[] Token) {
            DalleMex.AxisIdPointService.GetIdPointInfoRequest inValue = new DalleMex.AxisIdPointService.GetIdPointInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointInfoAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.SetIdPointResponse DalleMex.AxisIdPointService.AxisIdPointPort.SetIdPoint(DalleMex.AxisIdPointService.SetIdPointRequest request) {
            return base.Channel.SetIdPoint(request);
        }
        
        public string[] SetIdPoint(DalleMex.AxisIdPointService.IdPoint[] IdPoint) {
            DalleMex.AxisIdPointService.SetIdPointRequest inValue = new DalleMex.AxisIdPointService.SetIdPointRequest();
            inValue.IdPoint = IdPoint;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).SetIdPoint(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.SetIdPointResponse> DalleMex.AxisIdPointService.AxisIdPointPort.SetIdPointAsync(DalleMex.AxisIdPointService.SetIdPointRequest request) {
            return base.Channel.SetIdPointAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.SetIdPointResponse> SetIdPointAsync(DalleMex.AxisIdPointService.IdPoint[] IdPoint) {
            DalleMex.AxisIdPointService.SetIdPointRequest inValue = new DalleMex.AxisIdPointService.SetIdPointRequest();
            inValue.IdPoint = IdPoint;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).SetIdPointAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.AxisIdPointService.RemoveIdPointResponse DalleMex.AxisIdPointService.AxisIdPointPort.RemoveIdPoint(DalleMex.AxisIdPointService.RemoveIdPointRequest request) {
            return base.Channel.RemoveIdPoint(request);
        }
        
        public void RemoveIdPoint(string[] Token) {
            DalleMex.AxisIdPointService.RemoveIdPointRequest inValue = new DalleMex.AxisIdPointService.RemoveIdPointRequest();
            inValue.Token = Token;
            ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdPoint(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.AxisIdPointService.RemoveIdPointResponse> DalleMex.AxisIdPointService.AxisIdPointPort.RemoveIdPointAsync(DalleMex.AxisIdPointService.RemoveIdPointRequest request) {
            return base.Channel.RemoveIdPointAsync(request);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.RemoveIdPointResponse> RemoveIdPointAsync(string[] Token) {
            DalleMex.AxisIdPointService.RemoveIdPointRequest inValue = new DalleMex.AxisIdPointService.RemoveIdPointRequest();
            inValue.Token = Token;
            return ((DalleMex.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdPointAsync(inValue);
        }
        
        public DalleMex.AxisIdPointService.IdPointCapabilities GetIdPointCapabilities(string Token) {
            return base.Channel.GetIdPointCapabilities(Token);
        }
        
        public System.Threading.Tasks.Task<DalleMex.AxisIdPointService.IdPointCapabilities> GetIdPointCapabilitiesAsync(string Token) {
            return base.Channel.GetIdPointCapabilitiesAsync(Token);
        }
        
        public void FeedbackMessage(string Token, DalleMex.AxisIdPointService.IdPointFeedback Profile, string OtherProfile, string Message, DalleMex.AxisIdPointService.BinaryData Graphics, DalleMex.AxisIdPointService.BinaryData Audio) {
            base.Channel.FeedbackMessage(Token, Profile, OtherProfile, Message, Graphics, Audio);
        }
        
        public System.Threading.Tasks.Task FeedbackMessageAsync(string Token, DalleMex.AxisIdPointService.IdPointFeedback Profile, string OtherProfile, string Message, DalleMex.AxisIdPointService.BinaryData Graphics, DalleMex.AxisIdPointService.BinaryData Audio) {
            return base.Channel.FeedbackMessageAsync(Token, Profile, OtherProfile, Message, Graphics, Audio);
        }
    }
}
