namespace AxisInterface.AxisIdPointService {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class AxisIdPointPortClient : System.ServiceModel.ClientBase<AxisInterface.AxisIdPointService.AxisIdPointPort>, AxisInterface.AxisIdPointService.AxisIdPointPort {
        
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
        AxisInterface.AxisIdPointService.GetIdPointConfigurationListResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPointConfigurationList(AxisInterface.AxisIdPointService.GetIdPointConfigurationListRequest request) {
            return base.Channel.GetIdPointConfigurationList(request);
        }
        
        public string GetIdPointConfigurationList(System.Nullable<int> Limit, string StartReference, out AxisInterface.AxisIdPointService.IdPointConfiguration[] IdPointConfiguration) {
            AxisInterface.AxisIdPointService.GetIdPointConfigurationListRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisIdPointService.GetIdPointConfigurationListResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfigurationList(inValue);
            IdPointConfiguration = retVal.IdPointConfiguration;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdPointConfigurationResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPointConfiguration(AxisInterface.AxisIdPointService.GetIdPointConfigurationRequest request) {
            return base.Channel.GetIdPointConfiguration(request);
        }
        
        public AxisInterface.AxisIdPointService.IdPointConfiguration[] GetIdPointConfiguration(string[] Token) {
            AxisInterface.AxisIdPointService.GetIdPointConfigurationRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointConfigurationRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointService.GetIdPointConfigurationResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfiguration(inValue);
            return retVal.IdPointConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.SetIdPointConfigurationResponse AxisInterface.AxisIdPointService.AxisIdPointPort.SetIdPointConfiguration(AxisInterface.AxisIdPointService.SetIdPointConfigurationRequest request) {
            return base.Channel.SetIdPointConfiguration(request);
        }
        
        public string[] SetIdPointConfiguration(AxisInterface.AxisIdPointService.IdPointConfiguration[] IdPointConfiguration) {
            AxisInterface.AxisIdPointService.SetIdPointConfigurationRequest inValue = new AxisInterface.AxisIdPointService.SetIdPointConfigurationRequest();
            inValue.IdPointConfiguration = IdPointConfiguration;
            AxisInterface.AxisIdPointService.SetIdPointConfigurationResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).SetIdPointConfiguration(inValue);
            return retVal.Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.RemoveIdPointConfigurationResponse AxisInterface.AxisIdPointService.AxisIdPointPort.RemoveIdPointConfiguration(AxisInterface.AxisIdPointService.RemoveIdPointConfigurationRequest request) {
            return base.Channel.RemoveIdPointConfiguration(request);
        }
        
        public void RemoveIdPointConfiguration(string[] Token) {
            AxisInterface.AxisIdPointService.RemoveIdPointConfigurationRequest inValue = new AxisInterface.AxisIdPointService.RemoveIdPointConfigurationRequest();
            inValue.Token = Token;
            ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdPointConfiguration(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdPointConfigurationInfoResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPointConfigurationInfo(AxisInterface.AxisIdPointService.GetIdPointConfigurationInfoRequest request) {
            return base.Channel.GetIdPointConfigurationInfo(request);
        }
        
        public AxisInterface.AxisIdPointService.ConfigurationInfo[] GetIdPointConfigurationInfo(string Token) {
            AxisInterface.AxisIdPointService.GetIdPointConfigurationInfoRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointConfigurationInfoRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointService.GetIdPointConfigurationInfoResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointConfigurationInfo(inValue);
            return retVal.ConfigurationInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetLastCredentialResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetLastCredential(AxisInterface.AxisIdPointService.GetLastCredentialRequest request) {
            return base.Channel.GetLastCredential(request);
        }
        
        public AxisInterface.AxisIdPointService.IdData[] GetLastCredential(string Token) {
            AxisInterface.AxisIdPointService.GetLastCredentialRequest inValue = new AxisInterface.AxisIdPointService.GetLastCredentialRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointService.GetLastCredentialResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetLastCredential(inValue);
            return retVal.IdData;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdDataConfigurationListResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdDataConfigurationList(AxisInterface.AxisIdPointService.GetIdDataConfigurationListRequest request) {
            return base.Channel.GetIdDataConfigurationList(request);
        }
        
        public string GetIdDataConfigurationList(System.Nullable<int> Limit, string StartReference, out AxisInterface.AxisIdPointService.IdDataConfiguration[] IdDataConfiguration) {
            AxisInterface.AxisIdPointService.GetIdDataConfigurationListRequest inValue = new AxisInterface.AxisIdPointService.GetIdDataConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisIdPointService.GetIdDataConfigurationListResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdDataConfigurationList(inValue);
            IdDataConfiguration = retVal.IdDataConfiguration;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdDataConfigurationResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdDataConfiguration(AxisInterface.AxisIdPointService.GetIdDataConfigurationRequest request) {
            return base.Channel.GetIdDataConfiguration(request);
        }
        
        public AxisInterface.AxisIdPointService.IdDataConfiguration[] GetIdDataConfiguration(string[] Token) {
            AxisInterface.AxisIdPointService.GetIdDataConfigurationRequest inValue = new AxisInterface.AxisIdPointService.GetIdDataConfigurationRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointService.GetIdDataConfigurationResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdDataConfiguration(inValue);
            return retVal.IdDataConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.SetIdDataConfigurationResponse AxisInterface.AxisIdPointService.AxisIdPointPort.SetIdDataConfiguration(AxisInterface.AxisIdPointService.SetIdDataConfigurationRequest request) {
            return base.Channel.SetIdDataConfiguration(request);
        }
        
        public string[] SetIdDataConfiguration(AxisInterface.AxisIdPointService.IdDataConfiguration[] IdDataConfiguration) {
            AxisInterface.AxisIdPointService.SetIdDataConfigurationRequest inValue = new AxisInterface.AxisIdPointService.SetIdDataConfigurationRequest();
            inValue.IdDataConfiguration = IdDataConfiguration;
            AxisInterface.AxisIdPointService.SetIdDataConfigurationResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).SetIdDataConfiguration(inValue);
            return retVal.Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.RemoveIdDataConfigurationResponse AxisInterface.AxisIdPointService.AxisIdPointPort.RemoveIdDataConfiguration(AxisInterface.AxisIdPointService.RemoveIdDataConfigurationRequest request) {
            return base.Channel.RemoveIdDataConfiguration(request);
        }
        
        public void RemoveIdDataConfiguration(string[] Token) {
            AxisInterface.AxisIdPointService.RemoveIdDataConfigurationRequest inValue = new AxisInterface.AxisIdPointService.RemoveIdDataConfigurationRequest();
            inValue.Token = Token;
            ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdDataConfiguration(inValue);
        }
        
        public AxisInterface.AxisIdPointService.IdPointFeedback GetFeedbackMessage(string Token) {
            return base.Channel.GetFeedbackMessage(Token);
        }
        
        public AxisInterface.AxisIdPointService.ServiceCapabilities GetServiceCapabilities() {
            return base.Channel.GetServiceCapabilities();
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdPointListResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPointList(AxisInterface.AxisIdPointService.GetIdPointListRequest request) {
            return base.Channel.GetIdPointList(request);
        }
        
        public string GetIdPointList(int Limit, string StartReference, out AxisInterface.AxisIdPointService.IdPoint[] IdPoint) {
            AxisInterface.AxisIdPointService.GetIdPointListRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisIdPointService.GetIdPointListResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointList(inValue);
            IdPoint = retVal.IdPoint;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdPointResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPoint(AxisInterface.AxisIdPointService.GetIdPointRequest request) {
            return base.Channel.GetIdPoint(request);
        }
        
        public AxisInterface.AxisIdPointService.IdPoint[] GetIdPoint(string[] Token) {
            AxisInterface.AxisIdPointService.GetIdPointRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointService.GetIdPointResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPoint(inValue);
            return retVal.IdPoint;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdPointInfoListResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPointInfoList(AxisInterface.AxisIdPointService.GetIdPointInfoListRequest request) {
            return base.Channel.GetIdPointInfoList(request);
        }
        
        public string GetIdPointInfoList(int Limit, string StartReference, out AxisInterface.AxisIdPointService.IdPointInfo[] IdPointInfo) {
            AxisInterface.AxisIdPointService.GetIdPointInfoListRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisIdPointService.GetIdPointInfoListResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointInfoList(inValue);
            IdPointInfo = retVal.IdPointInfo;
            return retVal.NextStartReference;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.GetIdPointInfoResponse AxisInterface.AxisIdPointService.AxisIdPointPort.GetIdPointInfo(AxisInterface.AxisIdPointService.GetIdPointInfoRequest request) {
            return base.Channel.GetIdPointInfo(request);
        }
        
        public AxisInterface.AxisIdPointService.IdPointInfo[] GetIdPointInfo(string[] Token) {
            AxisInterface.AxisIdPointService.GetIdPointInfoRequest inValue = new AxisInterface.AxisIdPointService.GetIdPointInfoRequest();
            inValue.Token = Token;
            AxisInterface.AxisIdPointService.GetIdPointInfoResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).GetIdPointInfo(inValue);
            return retVal.IdPointInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.SetIdPointResponse AxisInterface.AxisIdPointService.AxisIdPointPort.SetIdPoint(AxisInterface.AxisIdPointService.SetIdPointRequest request) {
            return base.Channel.SetIdPoint(request);
        }
        
        public string[] SetIdPoint(AxisInterface.AxisIdPointService.IdPoint[] IdPoint) {
            AxisInterface.AxisIdPointService.SetIdPointRequest inValue = new AxisInterface.AxisIdPointService.SetIdPointRequest();
            inValue.IdPoint = IdPoint;
            AxisInterface.AxisIdPointService.SetIdPointResponse retVal = ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).SetIdPoint(inValue);
            return retVal.Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisIdPointService.RemoveIdPointResponse AxisInterface.AxisIdPointService.AxisIdPointPort.RemoveIdPoint(AxisInterface.AxisIdPointService.RemoveIdPointRequest request) {
            return base.Channel.RemoveIdPoint(request);
        }
        
        public void RemoveIdPoint(string[] Token) {
            AxisInterface.AxisIdPointService.RemoveIdPointRequest inValue = new AxisInterface.AxisIdPointService.RemoveIdPointRequest();
            inValue.Token = Token;
            ((AxisInterface.AxisIdPointService.AxisIdPointPort)(this)).RemoveIdPoint(inValue);
        }
        
        public AxisInterface.AxisIdPointService.IdPointCapabilities GetIdPointCapabilities(string Token) {
            return base.Channel.GetIdPointCapabilities(Token);
        }
        
        public void FeedbackMessage(string Token, AxisInterface.AxisIdPointService.IdPointFeedback Profile, string OtherProfile, string Message, AxisInterface.AxisIdPointService.BinaryData Graphics, AxisInterface.AxisIdPointService.BinaryData Audio) {
            base.Channel.FeedbackMessage(Token, Profile, OtherProfile, Message, Graphics, Audio);
        }
    }
}

namespace AxisInterface.AxisDoorControlService {
    using System.Xml.Serialization;
    using System.Diagnostics;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DoorConfiguration : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string deviceUUIDField;
        
        private Configuration[] configurationField;
        
        private string doorScheduleConfigurationField;
        
        private string tokenField;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string DeviceUUID {
            get {
                return this.deviceUUIDField;
            }
            set {
                this.deviceUUIDField = value;
                this.RaisePropertyChanged("DeviceUUID");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Configuration", Order=1)]
        public Configuration[] Configuration {
            get {
                return this.configurationField;
            }
            set {
                this.configurationField = value;
                this.RaisePropertyChanged("Configuration");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string DoorScheduleConfiguration {
            get {
                return this.doorScheduleConfigurationField;
            }
            set {
                this.doorScheduleConfigurationField = value;
                this.RaisePropertyChanged("DoorScheduleConfiguration");
            }
        }
        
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
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DoorPriorityAction : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string priorityLevelField;
        
        private string reasonField;
        
        private DoorActionType doorActionField;
        
        private System.Xml.XmlElement[] anyField;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string PriorityLevel {
            get {
                return this.priorityLevelField;
            }
            set {
                this.priorityLevelField = value;
                this.RaisePropertyChanged("PriorityLevel");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string Reason {
            get {
                return this.reasonField;
            }
            set {
                this.reasonField = value;
                this.RaisePropertyChanged("Reason");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public DoorActionType DoorAction {
            get {
                return this.doorActionField;
            }
            set {
                this.doorActionField = value;
                this.RaisePropertyChanged("DoorAction");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAnyElementAttribute(Order=3)]
        public System.Xml.XmlElement[] Any {
            get {
                return this.anyField;
            }
            set {
                this.anyField = value;
                this.RaisePropertyChanged("Any");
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
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DoorSchedule : object, System.ComponentModel.INotifyPropertyChanged {
        
        private ScheduledState[] scheduledStateField;
        
        private string priorityLevelField;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ScheduledState", Order=0)]
        public ScheduledState[] ScheduledState {
            get {
                return this.scheduledStateField;
            }
            set {
                this.scheduledStateField = value;
                this.RaisePropertyChanged("ScheduledState");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string PriorityLevel {
            get {
                return this.priorityLevelField;
            }
            set {
                this.priorityLevelField = value;
                this.RaisePropertyChanged("PriorityLevel");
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
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <remarks/>
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PriorityConfiguration))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Door))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DoorInfoBase))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DoorScheduleConfiguration))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/pacs")]
    public partial class DataEntity : object, System.ComponentModel.INotifyPropertyChanged {
        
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
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class PriorityConfiguration : DataEntity {
        
        private string nameField;
        
        private string defaultPriorityField;
        
        private DoorPriorityAction[] doorPriorityActionField;
        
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
        public string DefaultPriority {
            get {
                return this.defaultPriorityField;
            }
            set {
                this.defaultPriorityField = value;
                this.RaisePropertyChanged("DefaultPriority");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("DoorPriorityAction", Order=2)]
        public DoorPriorityAction[] DoorPriorityAction {
            get {
                return this.doorPriorityActionField;
            }
            set {
                this.doorPriorityActionField = value;
                this.RaisePropertyChanged("DoorPriorityAction");
            }
        }
    }

    /// <remarks/>
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Door))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class DoorInfoBase : DataEntity {
        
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
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public partial class Door : DoorInfoBase {
        
        private string accessTimeField;
        
        private string openTooLongTimeField;
        
        private string preAlarmTimeField;
        
        private string extendedAccessTimeField;
        
        private string extendedOpenTooLongTimeField;
        
        private string heartbeatIntervalField;
        
        private string priorityConfigurationField;
        
        private string defaultPriorityField;
        
        private System.Xml.XmlElement[] anyField;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration", Order=0)]
        public string AccessTime {
            get {
                return this.accessTimeField;
            }
            set {
                this.accessTimeField = value;
                this.RaisePropertyChanged("AccessTime");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration", Order=1)]
        public string OpenTooLongTime {
            get {
                return this.openTooLongTimeField;
            }
            set {
                this.openTooLongTimeField = value;
                this.RaisePropertyChanged("OpenTooLongTime");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration", Order=2)]
        public string PreAlarmTime {
            get {
                return this.preAlarmTimeField;
            }
            set {
                this.preAlarmTimeField = value;
                this.RaisePropertyChanged("PreAlarmTime");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration", Order=3)]
        public string ExtendedAccessTime {
            get {
                return this.extendedAccessTimeField;
            }
            set {
                this.extendedAccessTimeField = value;
                this.RaisePropertyChanged("ExtendedAccessTime");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration", Order=4)]
        public string ExtendedOpenTooLongTime {
            get {
                return this.extendedOpenTooLongTimeField;
            }
            set {
                this.extendedOpenTooLongTimeField = value;
                this.RaisePropertyChanged("ExtendedOpenTooLongTime");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="duration", Order=5)]
        public string HeartbeatInterval {
            get {
                return this.heartbeatIntervalField;
            }
            set {
                this.heartbeatIntervalField = value;
                this.RaisePropertyChanged("HeartbeatInterval");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string PriorityConfiguration {
            get {
                return this.priorityConfigurationField;
            }
            set {
                this.priorityConfigurationField = value;
                this.RaisePropertyChanged("PriorityConfiguration");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string DefaultPriority {
            get {
                return this.defaultPriorityField;
            }
            set {
                this.defaultPriorityField = value;
                this.RaisePropertyChanged("DefaultPriority");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAnyElementAttribute(Order=8)]
        public System.Xml.XmlElement[] Any {
            get {
                return this.anyField;
            }
            set {
                this.anyField = value;
                this.RaisePropertyChanged("Any");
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
}
