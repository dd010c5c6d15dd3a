#pragma warning disable 1591

namespace AxisInterface.IdPointServiceLegacy {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointListResponse", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdPoint")]
        public IdPoint[] IdPoint;
        
        public GetIdPointListResponse() {
        }
        
        public GetIdPointListResponse(string NextStartReference, IdPoint[] IdPoint) {
            this.NextStartReference = NextStartReference;
            this.IdPoint = IdPoint;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class IdPointPortClient : System.ServiceModel.ClientBase<AxisInterface.IdPointServiceLegacy.IdPointPort>, AxisInterface.IdPointServiceLegacy.IdPointPort {
        
        public IdPointPortClient() {
        }
        
        public IdPointPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public IdPointPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IdPointPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IdPointPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public AxisInterface.IdPointServiceLegacy.ServiceCapabilities GetServiceCapabilities() {
            return base.Channel.GetServiceCapabilities();
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.IdPointServiceLegacy.GetIdPointInfoListResponse AxisInterface.IdPointServiceLegacy.IdPointPort.GetIdPointInfoList(AxisInterface.IdPointServiceLegacy.GetIdPointInfoListRequest request) {
            return base.Channel.GetIdPointInfoList(request);
        }
        
        public string GetIdPointInfoList(System.Nullable<int> Limit, string StartReference, out AxisInterface.IdPointServiceLegacy.IdPointInfo[] IdPointInfo) {
            AxisInterface.IdPointServiceLegacy.GetIdPointInfoListRequest inValue = new AxisInterface.IdPointServiceLegacy.GetIdPointInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.IdPointServiceLegacy.GetIdPointInfoListResponse retVal = ((AxisInterface.IdPointServiceLegacy.IdPointPort)(this)).GetIdPointInfoList(inValue);
            IdPointInfo = retVal.IdPointInfo;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.IdPointServiceLegacy.GetIdPointInfoResponse AxisInterface.IdPointServiceLegacy.IdPointPort.GetIdPointInfo(AxisInterface.IdPointServiceLegacy.GetIdPointInfoRequest request) {
            return base.Channel.GetIdPointInfo(request);
        }
        
        public AxisInterface.IdPointServiceLegacy.IdPointInfo[] GetIdPointInfo(string[] Token) {
            AxisInterface.IdPointServiceLegacy.GetIdPointInfoRequest inValue = new AxisInterface.IdPointServiceLegacy.GetIdPointInfoRequest();
            inValue.Token = Token;
            return ((AxisInterface.IdPointServiceLegacy.IdPointPort)(this)).GetIdPointInfo(inValue).IdPointInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.IdPointServiceLegacy.GetIdPointListResponse AxisInterface.IdPointServiceLegacy.IdPointPort.GetIdPointList(AxisInterface.IdPointServiceLegacy.GetIdPointListRequest request) {
            return base.Channel.GetIdPointList(request);
        }
        
        public string GetIdPointList(System.Nullable<int> Limit, string StartReference, out AxisInterface.IdPointServiceLegacy.IdPoint[] IdPoint) {
            AxisInterface.IdPointServiceLegacy.GetIdPointListRequest inValue = new AxisInterface.IdPointServiceLegacy.GetIdPointListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.IdPointServiceLegacy.GetIdPointListResponse retVal = ((AxisInterface.IdPointServiceLegacy.IdPointPort)(this)).GetIdPointList(inValue);
            IdPoint = retVal.IdPoint;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.IdPointServiceLegacy.GetIdPointResponse AxisInterface.IdPointServiceLegacy.IdPointPort.GetIdPoint(AxisInterface.IdPointServiceLegacy.GetIdPointRequest request) {
            return base.Channel.GetIdPoint(request);
        }
        
        public AxisInterface.IdPointServiceLegacy.IdPoint[] GetIdPoint(string[] Token) {
            AxisInterface.IdPointServiceLegacy.GetIdPointRequest inValue = new AxisInterface.IdPointServiceLegacy.GetIdPointRequest();
            inValue.Token = Token;
            return ((AxisInterface.IdPointServiceLegacy.IdPointPort)(this)).GetIdPoint(inValue).IdPoint;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.IdPointServiceLegacy.SetIdPointResponse AxisInterface.IdPointServiceLegacy.IdPointPort.SetIdPoint(AxisInterface.IdPointServiceLegacy.SetIdPointRequest request) {
            return base.Channel.SetIdPoint(request);
        }
        
        public string[] SetIdPoint(AxisInterface.IdPointServiceLegacy.IdPoint[] IdPoint) {
            AxisInterface.IdPointServiceLegacy.SetIdPointRequest inValue = new AxisInterface.IdPointServiceLegacy.SetIdPointRequest();
            inValue.IdPoint = IdPoint;
            return ((AxisInterface.IdPointServiceLegacy.IdPointPort)(this)).SetIdPoint(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.IdPointServiceLegacy.RemoveIdPointResponse AxisInterface.IdPointServiceLegacy.IdPointPort.RemoveIdPoint(AxisInterface.IdPointServiceLegacy.RemoveIdPointRequest request) {
            return base.Channel.RemoveIdPoint(request);
        }
        
        public void RemoveIdPoint(string[] Token) {
            AxisInterface.IdPointServiceLegacy.RemoveIdPointRequest inValue = new AxisInterface.IdPointServiceLegacy.RemoveIdPointRequest();
            inValue.Token = Token;
            ((AxisInterface.IdPointServiceLegacy.IdPointPort)(this)).RemoveIdPoint(inValue);
        }
        
        public AxisInterface.IdPointServiceLegacy.IdPointCapabilities GetIdPointCapabilities(string Token) {
            return base.Channel.GetIdPointCapabilities(Token);
        }
        
        public void FeedbackMessage(string Token, AxisInterface.IdPointServiceLegacy.IdPointFeedback Profile, string OtherProfile, string Message, AxisInterface.IdPointServiceLegacy.BinaryData Graphics, AxisInterface.IdPointServiceLegacy.BinaryData Audio) {
            base.Channel.FeedbackMessage(Token, Profile, OtherProfile, Message, Graphics, Audio);
        }
    }
}
#pragma warning restore 1591
