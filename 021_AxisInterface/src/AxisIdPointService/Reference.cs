namespace AxisInterface.AxisIdPointService {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]
        public System.Nullable<int> Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        public string StartReference;
        
        public GetIdPointConfigurationListRequest() {
        }
        
        public GetIdPointConfigurationListRequest(System.Nullable<int> Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")]
        public IdPointConfiguration[] IdPointConfiguration;
        
        public GetIdPointConfigurationListResponse() {
        }
        
        public GetIdPointConfigurationListResponse(string NextStartReference, IdPointConfiguration[] IdPointConfiguration) {
            this.NextStartReference = NextStartReference;
            this.IdPointConfiguration = IdPointConfiguration;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]
        public System.Nullable<int> Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        public string StartReference;
        
        public GetIdDataConfigurationListRequest() {
        }
        
        public GetIdDataConfigurationListRequest(System.Nullable<int> Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")]
        public IdDataConfiguration[] IdDataConfiguration;
        
        public GetIdDataConfigurationListResponse() {
        }
        
        public GetIdDataConfigurationListResponse(string NextStartReference, IdDataConfiguration[] IdDataConfiguration) {
            this.NextStartReference = NextStartReference;
            this.IdDataConfiguration = IdDataConfiguration;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        public string StartReference;
        
        public GetIdPointListRequest() {
        }
        
        public GetIdPointListRequest(int Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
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
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointInfoListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        public string StartReference;
        
        public GetIdPointInfoListRequest() {
        }
        
        public GetIdPointInfoListRequest(int Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointInfoListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointInfo")]
        public IdPointInfo[] IdPointInfo;
        
        public GetIdPointInfoListResponse() {
        }
        
        public GetIdPointInfoListResponse(string NextStartReference, IdPointInfo[] IdPointInfo) {
            this.NextStartReference = NextStartReference;
            this.IdPointInfo = IdPointInfo;
        }
    }
}
