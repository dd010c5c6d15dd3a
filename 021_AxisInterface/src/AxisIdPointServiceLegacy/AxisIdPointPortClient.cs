#pragma warning disable 1591

namespace AxisInterface.AxisIdPointServiceLegacy {
    using System.Xml.Serialization;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class AxisIdPointPortClient : System.ServiceModel.ClientBase<AxisIdPointPort>, AxisIdPointPort {
        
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
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationListResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.GetIdPointConfigurationList(AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationListRequest request) {
            return base.Channel.GetIdPointConfigurationList(request);
        }
        
        public string GetIdPointConfigurationList(int? Limit, string StartReference, out AxisInterface.AxisIdPointServiceLegacy.IdPointConfiguration[] IdPointConfiguration) {
            AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationListRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationListResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).GetIdPointConfigurationList(inValue);
            IdPointConfiguration = retVal.IdPointConfiguration;
            return retVal.NextStartReference;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.GetIdPointConfiguration(AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationRequest request) {
            return base.Channel.GetIdPointConfiguration(request);
        }
        
        public AxisInterface.AxisIdPointServiceLegacy.IdPointConfiguration[] GetIdPointConfiguration(string[] Token) {
            AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).GetIdPointConfiguration(inValue);
            return retVal.IdPointConfiguration;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.SetIdPointConfigurationResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.SetIdPointConfiguration(AxisInterface.AxisIdPointServiceLegacy.SetIdPointConfigurationRequest request) {
            return base.Channel.SetIdPointConfiguration(request);
        }
        
        public string[] SetIdPointConfiguration(AxisInterface.AxisIdPointServiceLegacy.IdPointConfiguration[] IdPointConfiguration) {
            AxisInterface.AxisIdPointServiceLegacy.SetIdPointConfigurationRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.SetIdPointConfigurationRequest();
            inValue.IdPointConfiguration = IdPointConfiguration;
            AxisInterface.AxisIdPointServiceLegacy.SetIdPointConfigurationResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).SetIdPointConfiguration(inValue);
            return retVal.Token;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.RemoveIdPointConfigurationResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.RemoveIdPointConfiguration(AxisInterface.AxisIdPointServiceLegacy.RemoveIdPointConfigurationRequest request) {
            return base.Channel.RemoveIdPointConfiguration(request);
        }
        
        public void RemoveIdPointConfiguration(string[] Token) {
            AxisInterface.AxisIdPointServiceLegacy.RemoveIdPointConfigurationRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.RemoveIdPointConfigurationRequest();
            inValue.Token = Token;
            ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).RemoveIdPointConfiguration(inValue);
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationInfoResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.GetIdPointConfigurationInfo(AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationInfoRequest request) {
            return base.Channel.GetIdPointConfigurationInfo(request);
        }
        
        public AxisInterface.AxisIdPointServiceLegacy.ConfigurationInfo[] GetIdPointConfigurationInfo(string Token) {
            AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationInfoRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationInfoRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointServiceLegacy.GetIdPointConfigurationInfoResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).GetIdPointConfigurationInfo(inValue);
            return retVal.ConfigurationInfo;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.GetLastCredentialResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.GetLastCredential(AxisInterface.AxisIdPointServiceLegacy.GetLastCredentialRequest request) {
            return base.Channel.GetLastCredential(request);
        }
        
        public AxisInterface.AxisIdPointServiceLegacy.IdData[] GetLastCredential(string Token) {
            AxisInterface.AxisIdPointServiceLegacy.GetLastCredentialRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.GetLastCredentialRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointServiceLegacy.GetLastCredentialResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).GetLastCredential(inValue);
            return retVal.IdData;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationListResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.GetIdDataConfigurationList(AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationListRequest request) {
            return base.Channel.GetIdDataConfigurationList(request);
        }
        
        public string GetIdDataConfigurationList(int? Limit, string StartReference, out AxisInterface.AxisIdPointServiceLegacy.IdDataConfiguration[] IdDataConfiguration) {
            AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationListRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationListResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).GetIdDataConfigurationList(inValue);
            IdDataConfiguration = retVal.IdDataConfiguration;
            return retVal.NextStartReference;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.GetIdDataConfiguration(AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationRequest request) {
            return base.Channel.GetIdDataConfiguration(request);
        }
        
        public AxisInterface.AxisIdPointServiceLegacy.IdDataConfiguration[] GetIdDataConfiguration(string[] Token) {
            AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointServiceLegacy.GetIdDataConfigurationResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).GetIdDataConfiguration(inValue);
            return retVal.IdDataConfiguration;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.SetIdDataConfigurationResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.SetIdDataConfiguration(AxisInterface.AxisIdPointServiceLegacy.SetIdDataConfigurationRequest request) {
            return base.Channel.SetIdDataConfiguration(request);
        }
        
        public string[] SetIdDataConfiguration(AxisInterface.AxisIdPointServiceLegacy.IdDataConfiguration[] IdDataConfiguration) {
            AxisInterface.AxisIdPointServiceLegacy.SetIdDataConfigurationRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.SetIdDataConfigurationRequest();
            inValue.IdDataConfiguration = IdDataConfiguration;
            AxisInterface.AxisIdPointServiceLegacy.SetIdDataConfigurationResponse retVal = ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).SetIdDataConfiguration(inValue);
            return retVal.Token;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointServiceLegacy.RemoveIdDataConfigurationResponse AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort.RemoveIdDataConfiguration(AxisInterface.AxisIdPointServiceLegacy.RemoveIdDataConfigurationRequest request) {
            return base.Channel.RemoveIdDataConfiguration(request);
        }
        
        public void RemoveIdDataConfiguration(string[] Token) {
            AxisInterface.AxisIdPointServiceLegacy.RemoveIdDataConfigurationRequest inValue = new AxisInterface.AxisIdPointServiceLegacy.RemoveIdDataConfigurationRequest();
            inValue.Token = Token;
            ((AxisInterface.AxisIdPointServiceLegacy.AxisIdPointPort)(this)).RemoveIdDataConfiguration(inValue);
        }
        
        public AxisInterface.AxisIdPointServiceLegacy.IdPointFeedback GetFeedbackMessage(string Token) {
            return base.Channel.GetFeedbackMessage(Token);
        }
    }
}
#pragma warning restore 1591
