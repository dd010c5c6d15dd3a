namespace AxisInterface.EventLoggerService {
    using System;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public partial class FetchedEvent : object, System.ComponentModel.INotifyPropertyChanged {
        
        private long rowidField;
        
        private string tokenField;
        
        private string uUIDField;
        
        private System.DateTime utcTimeField;
        
        private FetchedEventKeyValue[] keyValuesField;
        
        private string[] tagsField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public long rowid {
            get {
                return this.rowidField;
            }
            set {
                this.rowidField = value;
                this.RaisePropertyChanged("rowid");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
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
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string UUID {
            get {
                return this.uUIDField;
            }
            set {
                this.uUIDField = value;
                this.RaisePropertyChanged("UUID");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public System.DateTime UtcTime {
            get {
                return this.utcTimeField;
            }
            set {
                this.utcTimeField = value;
                this.RaisePropertyChanged("UtcTime");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("KeyValues", Order=4)]
        public FetchedEventKeyValue[] KeyValues {
            get {
                return this.keyValuesField;
            }
            set {
                this.keyValuesField = value;
                this.RaisePropertyChanged("KeyValues");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Tags", Order=5)]
        public string[] Tags {
            get {
                return this.tagsField;
            }
            set {
                this.tagsField = value;
                this.RaisePropertyChanged("Tags");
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
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchEvents", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public partial class FetchEventsRequest {
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        public System.DateTime Start;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public System.DateTime Stop;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("Filters")]
        public FilterKeyValue[] Filters;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=3)]
        public int Limit;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=4)]
        public long RowID;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=5)]
        public bool Descending;
        
        public FetchEventsRequest() {
        }
        
        public FetchEventsRequest(System.DateTime Start, System.DateTime Stop, FilterKeyValue[] Filters, int Limit, long RowID, bool Descending) {
            this.Start = Start;
            this.Stop = Stop;
            this.Filters = Filters;
            this.Limit = Limit;
            this.RowID = RowID;
            this.Descending = Descending;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchEventsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public partial class FetchEventsResponse {
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Event")]
        public FetchedEvent[] Event;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public bool More;
        
        public FetchEventsResponse() {
        }
        
        public FetchEventsResponse(FetchedEvent[] Event, bool More) {
            this.Event = Event;
            this.More = More;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchAlarms", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public partial class FetchAlarmsRequest {
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        public System.DateTime Start;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public System.DateTime Stop;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("Filters")]
        public FilterKeyValue[] Filters;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=3)]
        public int Limit;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=4)]
        public long RowID;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=5)]
        public bool Descending;
        
        public FetchAlarmsRequest() {
        }
        
        public FetchAlarmsRequest(System.DateTime Start, System.DateTime Stop, FilterKeyValue[] Filters, int Limit, long RowID, bool Descending) {
            this.Start = Start;
            this.Stop = Stop;
            this.Filters = Filters;
            this.Limit = Limit;
            this.RowID = RowID;
            this.Descending = Descending;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchAlarmsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public partial class FetchAlarmsResponse {
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Alarm")]
        public FetchedEvent[] Alarm;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public bool More;
        
        public FetchAlarmsResponse() {
        }
        
        public FetchAlarmsResponse(FetchedEvent[] Alarm, bool More) {
            this.Alarm = Alarm;
            this.More = More;
        }
    }
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class EventLoggerPortClient : System.ServiceModel.ClientBase<EventLoggerPort>, EventLoggerPort {
        
        public EventLoggerPortClient() {
        }
        
        public EventLoggerPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public EventLoggerPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public EventLoggerPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public EventLoggerPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress): 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        FetchEventsResponse EventLoggerPort.FetchEvents(FetchEventsRequest request) {
            return base.Channel.FetchEvents(request);
        }
        
        public FetchedEvent[] FetchEvents(System.DateTime Start, System.DateTime Stop, FilterKeyValue[] Filters, int Limit, long RowID, bool Descending, out bool More) {
            FetchEventsRequest inValue = new FetchEventsRequest();
            inValue.Start = Start;
            inValue.Stop = Stop;
            inValue.Filters = Filters;
            inValue.Limit = Limit;
            inValue.RowID = RowID;
            inValue.Descending = Descending;
            FetchEventsResponse retVal = ((EventLoggerPort)(this)).FetchEvents(inValue);
            More = retVal.More;
            return retVal.Event;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        FetchAlarmsResponse EventLoggerPort.FetchAlarms(FetchAlarmsRequest request) {
            return base.Channel.FetchAlarms(request);
        }
        
        public FetchedEvent[] FetchAlarms(System.DateTime Start, System.DateTime Stop, FilterKeyValue[] Filters, int Limit, long RowID, bool Descending, out bool More) {
            FetchAlarmsRequest inValue = new FetchAlarmsRequest();
            inValue.Start = Start;
            inValue.Stop = Stop;
            inValue.Filters = Filters;
            inValue.Limit = Limit;
            inValue.RowID = RowID;
            inValue.Descending = Descending;
            FetchAlarmsResponse retVal = ((EventLoggerPort)(this)).FetchAlarms(inValue);
            More = retVal.More;
            return retVal.Alarm;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveLoggedAlarmResponse EventLoggerPort.RemoveLoggedAlarm(RemoveLoggedAlarmRequest request) {
            return base.Channel.RemoveLoggedAlarm(request);
        }
        
        public void RemoveLoggedAlarm(string[] Token) {
            RemoveLoggedAlarmRequest inValue = new RemoveLoggedAlarmRequest();
            inValue.Token = Token;
            ((EventLoggerPort)(this)).RemoveLoggedAlarm(inValue);
        }
    }
}
