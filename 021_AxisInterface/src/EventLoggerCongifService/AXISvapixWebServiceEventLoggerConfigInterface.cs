namespace AxisInterface.EventLoggerCongifService {
    using System;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig")]
    public partial class IgnoreFilter : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string tokenField;
        
        private KeyValue[] keyValuesField;
        
        private string[] uUIDsField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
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
        [System.Xml.Serialization.XmlElementAttribute("KeyValues", Order=1)]
        public KeyValue[] KeyValues {
            get {
                return this.keyValuesField;
            }
            set {
                this.keyValuesField = value;
                this.RaisePropertyChanged("KeyValues");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("UUIDs", Order=2)]
        public string[] UUIDs {
            get {
                return this.uUIDsField;
            }
            set {
                this.uUIDsField = value;
                this.RaisePropertyChanged("UUIDs");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig")]
    public partial class AlarmFilter : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string tokenField;
        
        private KeyValue[] keyValuesField;
        
        private string[] uUIDsField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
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
        [System.Xml.Serialization.XmlElementAttribute("KeyValues", Order=1)]
        public KeyValue[] KeyValues {
            get {
                return this.keyValuesField;
            }
            set {
                this.keyValuesField = value;
                this.RaisePropertyChanged("KeyValues");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("UUIDs", Order=2)]
        public string[] UUIDs {
            get {
                return this.uUIDsField;
            }
            set {
                this.uUIDsField = value;
                this.RaisePropertyChanged("UUIDs");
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
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class EventLoggerConfigPortClient : System.ServiceModel.ClientBase<EventLoggerConfigPort>, EventLoggerConfigPort {
        
        public EventLoggerConfigPortClient() {
        }
        
        public EventLoggerConfigPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public EventLoggerConfigPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public EventLoggerConfigPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public EventLoggerConfigPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress): 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetIgnoreFilterResponse EventLoggerConfigPort.SetIgnoreFilter(SetIgnoreFilterRequest request) {
            return base.Channel.SetIgnoreFilter(request);
        }
        
        public string[] SetIgnoreFilter(IgnoreFilter[] Filter) {
            SetIgnoreFilterRequest inValue = new SetIgnoreFilterRequest();
            inValue.Filter = Filter;
            SetIgnoreFilterResponse retVal = ((EventLoggerConfigPort)(this)).SetIgnoreFilter(inValue);
            return retVal.Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveIgnoreFilterResponse EventLoggerConfigPort.RemoveIgnoreFilter(RemoveIgnoreFilterRequest request) {
            return base.Channel.RemoveIgnoreFilter(request);
        }
        
        public void RemoveIgnoreFilter(string[] Token) {
            RemoveIgnoreFilterRequest inValue = new RemoveIgnoreFilterRequest();
            inValue.Token = Token;
            ((EventLoggerConfigPort)(this)).RemoveIgnoreFilter(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetIgnoreFilterListResponse EventLoggerConfigPort.GetIgnoreFilterList(GetIgnoreFilterListRequest request) {
            return base.Channel.GetIgnoreFilterList(request);
        }
        
        public IgnoreFilter[] GetIgnoreFilterList() {
            GetIgnoreFilterListRequest inValue = new GetIgnoreFilterListRequest();
            GetIgnoreFilterListResponse retVal = ((EventLoggerConfigPort)(this)).GetIgnoreFilterList(inValue);
            return retVal.Filter;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetAlarmFilterResponse EventLoggerConfigPort.SetAlarmFilter(SetAlarmFilterRequest request) {
            return base.Channel.SetAlarmFilter(request);
        }
        
        public string[] SetAlarmFilter(AlarmFilter[] Filter) {
            SetAlarmFilterRequest inValue = new SetAlarmFilterRequest();
            inValue.Filter = Filter;
            SetAlarmFilterResponse retVal = ((EventLoggerConfigPort)(this)).SetAlarmFilter(inValue);
            return retVal.Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveAlarmFilterResponse EventLoggerConfigPort.RemoveAlarmFilter(RemoveAlarmFilterRequest request) {
            return base.Channel.RemoveAlarmFilter(request);
        }
        
        public void RemoveAlarmFilter(string[] Token) {
            RemoveAlarmFilterRequest inValue = new RemoveAlarmFilterRequest();
            inValue.Token = Token;
            ((EventLoggerConfigPort)(this)).RemoveAlarmFilter(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetAlarmFilterListResponse EventLoggerConfigPort.GetAlarmFilterList(GetAlarmFilterListRequest request) {
            return base.Channel.GetAlarmFilterList(request);
        }
        
        public AlarmFilter[] GetAlarmFilterList() {
            GetAlarmFilterListRequest inValue = new GetAlarmFilterListRequest();
            GetAlarmFilterListResponse retVal = ((EventLoggerConfigPort)(this)).GetAlarmFilterList(inValue);
            return retVal.Filter;
        }
    }
}
