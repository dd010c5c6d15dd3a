namespace AxisInterface.UserService {
    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2117.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/pacs")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(UserInfo))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(User))]
    public class DataEntity : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string tokenField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string token {
            get {
                return this.tokenField;
            }
            set {
                this.tokenField = value;
                this.RaisePropertyChanged("token");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2117.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/user")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(User))]
    public class UserInfo : DataEntity {
        
        private string nameField;
        
        private string descriptionField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
                this.RaisePropertyChanged("Name");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
                this.RaisePropertyChanged("Description");
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2117.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/user")]
    public class User : UserInfo {
        
        private Attribute[] attributeField;
        
        private UserExtension extensionField;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Attribute", Order=0)]
        public Attribute[] Attribute {
            get {
                return this.attributeField;
            }
            set {
                this.attributeField = value;
                this.RaisePropertyChanged("Attribute");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public UserExtension Extension {
            get {
                return this.extensionField;
            }
            set {
                this.extensionField = value;
                this.RaisePropertyChanged("Extension");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAnyAttributeAttribute()]
        public System.Xml.XmlAttribute[] AnyAttr {
            get {
                return this.anyAttrField;
            }
            set {
                this.anyAttrField = value;
                this.RaisePropertyChanged("AnyAttr");
            }
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=true, WrapperName="GetUserInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/user")]
    public class GetUserInfoListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=0)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=1)]
        public string StartReference;
        
        public GetUserInfoListRequest() {
        }
        
        public GetUserInfoListRequest(int Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=true, WrapperName="GetUserInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/user")]
    public class GetUserInfoListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("UserInfo")]
        public UserInfo[] UserInfo;
        
        public GetUserInfoListResponse() {
        }
        
        public GetUserInfoListResponse(string NextStartReference, UserInfo[] UserInfo) {
            this.NextStartReference = NextStartReference;
            this.UserInfo = UserInfo;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=true, WrapperName="GetUserList", WrapperNamespace="http://www.axis.com/vapix/ws/user")]
    public class GetUserListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]
        public System.Nullable<int> Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=1)]
        public string StartReference;
        
        public GetUserListRequest() {
        }
        
        public GetUserListRequest(System.Nullable<int> Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=true, WrapperName="GetUserListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/user")]
    public class GetUserListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/user", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("User")]
        public User[] User;
        
        public GetUserListResponse() {
        }
        
        public GetUserListResponse(string NextStartReference, User[] User) {
            this.NextStartReference = NextStartReference;
            this.User = User;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class UserAxisPortClient : System.ServiceModel.ClientBase<UserAxisPort>, UserAxisPort {
        
        public UserAxisPortClient() {
        }
        
        public UserAxisPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public UserAxisPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public UserAxisPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public UserAxisPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public ServiceCapabilities GetServiceCapabilities() {
            return base.Channel.GetServiceCapabilities();
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetUserInfoListResponse UserAxisPort.GetUserInfoList(GetUserInfoListRequest request) {
            return base.Channel.GetUserInfoList(request);
        }

        public string GetUserInfoList(int Limit, string StartReference, out UserInfo[] UserInfo) {
            GetUserInfoListRequest inValue = new GetUserInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetUserInfoListResponse retVal = ((UserAxisPort)(this)).GetUserInfoList(inValue);
            UserInfo = retVal.UserInfo;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetUserInfoResponse UserAxisPort.GetUserInfo(GetUserInfoRequest request) {
            return base.Channel.GetUserInfo(request);
        }
        
        public UserInfo[] GetUserInfo(string[] Token) {
            GetUserInfoRequest inValue = new GetUserInfoRequest();
            inValue.Token = Token;
            GetUserInfoResponse retVal = ((UserAxisPort)(this)).GetUserInfo(inValue);
            return retVal.UserInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetUserListResponse UserAxisPort.GetUserList(GetUserListRequest request) {
            return base.Channel.GetUserList(request);
        }
        
        public string GetUserList(System.Nullable<int> Limit, string StartReference, out User[] User) {
            GetUserListRequest inValue = new GetUserListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetUserListResponse retVal = ((UserAxisPort)(this)).GetUserList(inValue);
            User = retVal.User;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetUserResponse UserAxisPort.GetUser(GetUserRequest request) {
            return base.Channel.GetUser(request);
        }
        
        public User[] GetUser(string[] Token) {
            GetUserRequest inValue = new GetUserRequest();
            inValue.Token = Token;
            GetUserResponse retVal = ((UserAxisPort)(this)).GetUser(inValue);
            return retVal.User;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetUserResponse UserAxisPort.SetUser(SetUserRequest request) {
            return base.Channel.SetUser(request);
        }
        
        public string[] SetUser(User[] User) {
            SetUserRequest inValue = new SetUserRequest();
            inValue.User = User;
            SetUserResponse retVal = ((UserAxisPort)(this)).SetUser(inValue);
            return retVal.Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveUserResponse UserAxisPort.RemoveUser(RemoveUserRequest request) {
            return base.Channel.RemoveUser(request);
        }
        
        public void RemoveUser(string[] Token) {
            RemoveUserRequest inValue = new RemoveUserRequest();
            inValue.Token = Token;
            ((UserAxisPort)(this)).RemoveUser(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetUserInfoByCredentialTokenResponse UserAxisPort.GetUserInfoByCredentialToken(GetUserInfoByCredentialTokenRequest request) {
            return base.Channel.GetUserInfoByCredentialToken(request);
        }
        
        public UserInfo[] GetUserInfoByCredentialToken(string CredentialToken) {
            GetUserInfoByCredentialTokenRequest inValue = new GetUserInfoByCredentialTokenRequest();
            inValue.CredentialToken = CredentialToken;
            GetUserInfoByCredentialTokenResponse retVal = ((UserAxisPort)(this)).GetUserInfoByCredentialToken(inValue);
            return retVal.UserInfo;
        }
    }
}
