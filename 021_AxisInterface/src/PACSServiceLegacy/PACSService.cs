#pragma warning disable 1591

namespace AxisInterface.PACSServiceLegacy {
    
    
    /// <summary>
    /// Generated from message VerifyRequest.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="VerifyRequest", WrapperNamespace="http://www.onvif.org/ver10/accesscontrol/wsdl", IsWrapped=true)]
    public class VerifyRequestRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=0)]
        public string Token;        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdData")]
        public IdData[] IdData;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=2)]
        public string SourceToken;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=3)]
        public string TargetToken;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=4)]
        public string Action;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=5)]
        [System.Xml.Serialization.XmlElementAttribute("Environment")]
        public NameValue[] Environment;
        
        public VerifyRequestRequest() {
        }
        
        public VerifyRequestRequest(string Token, IdData[] IdData, string SourceToken, string TargetToken, string Action, NameValue[] Environment) {
            this.Token = Token;
            this.IdData = IdData;
            this.SourceToken = SourceToken;
            this.TargetToken = TargetToken;
            this.Action = Action;
            this.Environment = Environment;
        }
    }
    
    /// <summary>
    /// Generated from message VerifyRequestResponse.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="VerifyRequestResponse", WrapperNamespace="http://www.onvif.org/ver10/accesscontrol/wsdl", IsWrapped=true)]
    public class VerifyRequestResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=0)]
        public bool AccessGranted;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=1)]
        public string Reason;
        
        public VerifyRequestResponse() {
        }
        
        public VerifyRequestResponse(bool AccessGranted, string Reason) {
            this.AccessGranted = AccessGranted;
            this.Reason = Reason;
        }
    }
    
    /// <summary>
    /// Generated from message RequestAccess.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="RequestAccess", WrapperNamespace="http://www.onvif.org/ver10/accesscontrol/wsdl", IsWrapped=true)]
    public class RequestAccessRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=0)]
        public string Token;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdData")]
        public IdData[] IdData;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=2)]
        public string SourceToken;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=3)]
        public string TargetToken;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=4)]
        public string Action;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=5)]
        [System.Xml.Serialization.XmlElementAttribute("Environment")]
        public NameValue[] Environment;
        
        public RequestAccessRequest() {
        }
        
        public RequestAccessRequest(string Token, IdData[] IdData, string SourceToken, string TargetToken, string Action, NameValue[] Environment) {
            this.Token = Token;
            this.IdData = IdData;
            this.SourceToken = SourceToken;
            this.TargetToken = TargetToken;
            this.Action = Action;
            this.Environment = Environment;
        }
    }
    
    /// <summary>
    /// Generated from message RequestAccessResponse.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="RequestAccessResponse", WrapperNamespace="http://www.onvif.org/ver10/accesscontrol/wsdl", IsWrapped=true)]
    public class RequestAccessResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=0)]
        public bool AccessGranted;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/accesscontrol/wsdl", Order=1)]
        public string Reason;
        
        public RequestAccessResponse() {
        }
        
        public RequestAccessResponse(bool AccessGranted, string Reason) {
            this.AccessGranted = AccessGranted;
            this.Reason = Reason;
        }
    }
}
#pragma warning restore 1591
