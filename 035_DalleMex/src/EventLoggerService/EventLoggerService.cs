namespace DalleMex.EventLoggerService
{
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.ComponentModel;
    using System.ServiceModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public class FilterSet : object, System.ComponentModel.INotifyPropertyChanged {
        
        private System.DateTime startField;
        
        private bool startFieldSpecified;
        
        private System.DateTime stopField;
        
        private bool stopFieldSpecified;
        
        private string uUIDField;
        
        private FilterKeyValue[] filtersField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public System.DateTime Start {
            get {
                return this.startField;
            }
            set {
                this.startField = value;
                this.RaisePropertyChanged("Start");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StartSpecified {
            get {
                return this.startFieldSpecified;
            }
            set {
                this.startFieldSpecified = value;
                this.RaisePropertyChanged("StartSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public System.DateTime Stop {
            get {
                return this.stopField;
            }
            set {
                this.stopField = value;
                this.RaisePropertyChanged("Stop");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool StopSpecified {
            get {
                return this.stopFieldSpecified;
            }
            set {
                this.stopFieldSpecified = value;
                this.RaisePropertyChanged("StopSpecified");
            }
        }
        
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
        
        [System.Xml.Serialization.XmlElementAttribute("Filters", Order=3)]
        public FilterKeyValue[] Filters {
            get {
                return this.filtersField;
            }
            set {
                this.filtersField = value;
                this.RaisePropertyChanged("Filters");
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public class FetchedEventKeyValue : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string keyField;
        
        private string valueField;
        
        private string[] tagsField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string Key {
            get {
                return this.keyField;
            }
            set {
                this.keyField = value;
                this.RaisePropertyChanged("Key");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string Value {
            get {
                return this.valueField;
            }
            set {
                this.valueField = value;
                this.RaisePropertyChanged("Value");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Tags", Order=2)]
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger")]
    public class FetchedEvent : object, System.ComponentModel.INotifyPropertyChanged {
        
        private long rowidField;
        
        private string uUIDField;
        
        private System.DateTime utcTimeField;
        
        private FetchedEventKeyValue[] keyValuesField;
        
        private string[] tagsField;
        
        private string tokenField;
        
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
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string UUID {
            get {
                return this.uUIDField;
            }
            set {
                this.uUIDField = value;
                this.RaisePropertyChanged("UUID");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public System.DateTime UtcTime {
            get {
                return this.utcTimeField;
            }
            set {
                this.utcTimeField = value;
                this.RaisePropertyChanged("UtcTime");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("KeyValues", Order=3)]
        public FetchedEventKeyValue[] KeyValues {
            get {
                return this.keyValuesField;
            }
            set {
                this.keyValuesField = value;
                this.RaisePropertyChanged("KeyValues");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Tags", Order=4)]
        public string[] Tags {
            get {
                return this.tagsField;
            }
            set {
                this.tagsField = value;
                this.RaisePropertyChanged("Tags");
            }
        }
        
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

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchEvents", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchEventsRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        public System.DateTime Start;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public System.DateTime Stop;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("Filters")]
        public FilterKeyValue[] Filters;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=3)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=4)]
        public long RowID;
        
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

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchEventsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchEventsResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Event")]
        public FetchedEvent[] Event;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public bool More;
        
        public FetchEventsResponse() {
        }
        
        public FetchEventsResponse(FetchedEvent[] Event, bool More) {
            this.Event = Event;
            this.More = More;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchEvents2", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchEvents2Request {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("FilterSets")]
        public FilterSet[] FilterSets;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=2)]
        public long RowID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=3)]
        public bool Descending;
        
        public FetchEvents2Request() {
        }
        
        public FetchEvents2Request(FilterSet[] FilterSets, int Limit, long RowID, bool Descending) {
            this.FilterSets = FilterSets;
            this.Limit = Limit;
            this.RowID = RowID;
            this.Descending = Descending;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchEvents2Response", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchEvents2Response {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Event")]
        public FetchedEvent[] Event;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public bool More;
        
        public FetchEvents2Response() {
        }
        
        public FetchEvents2Response(FetchedEvent[] Event, bool More) {
            this.Event = Event;
            this.More = More;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchAlarms", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchAlarmsRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        public System.DateTime Start;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public System.DateTime Stop;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=2)]
        [System.Xml.Serialization.XmlElementAttribute("Filters")]
        public FilterKeyValue[] Filters;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=3)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=4)]
        public long RowID;
        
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

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchAlarmsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchAlarmsResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Alarm")]
        public FetchedEvent[] Alarm;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public bool More;
        
        public FetchAlarmsResponse() {
        }
        
        public FetchAlarmsResponse(FetchedEvent[] Alarm, bool More) {
            this.Alarm = Alarm;
            this.More = More;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchAlarms2", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchAlarms2Request {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("FilterSets")]
        public FilterSet[] FilterSets;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=2)]
        public long RowID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=3)]
        public bool Descending;
        
        public FetchAlarms2Request() {
        }
        
        public FetchAlarms2Request(FilterSet[] FilterSets, int Limit, long RowID, bool Descending) {
            this.FilterSets = FilterSets;
            this.Limit = Limit;
            this.RowID = RowID;
            this.Descending = Descending;
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="FetchAlarms2Response", WrapperNamespace="http://www.axis.com/vapix/ws/EventLogger", IsWrapped=true)]
    public class FetchAlarms2Response {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Alarm")]
        public FetchedEvent[] Alarm;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLogger", Order=1)]
        public bool More;
        
        public FetchAlarms2Response() {
        }
        
        public FetchAlarms2Response(FetchedEvent[] Alarm, bool More) {
            this.Alarm = Alarm;
            this.More = More;
        }
    }

}
