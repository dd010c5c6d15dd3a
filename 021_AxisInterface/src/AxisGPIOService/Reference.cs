#pragma warning disable 1591

namespace AxisInterface.AxisGPIOService {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public partial class ServiceCapabilities : object, System.ComponentModel.INotifyPropertyChanged {
        
        private uint maxLimitField;
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint MaxLimit {
            get {
                return this.maxLimitField;
            }
            set {
                this.maxLimitField = value;
                this.RaisePropertyChanged("MaxLimit");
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public partial class SupervisedInputCapabilities : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int maxNumberOfRangesField;
        
        private int minVoltageRangeField;
        
        private int minVoltageLevelField;
        
        private int maxVoltageLevelField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int MaxNumberOfRanges {
            get {
                return this.maxNumberOfRangesField;
            }
            set {
                this.maxNumberOfRangesField = value;
                this.RaisePropertyChanged("MaxNumberOfRanges");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int MinVoltageRange {
            get {
                return this.minVoltageRangeField;
            }
            set {
                this.minVoltageRangeField = value;
                this.RaisePropertyChanged("MinVoltageRange");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int MinVoltageLevel {
            get {
                return this.minVoltageLevelField;
            }
            set {
                this.minVoltageLevelField = value;
                this.RaisePropertyChanged("MinVoltageLevel");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int MaxVoltageLevel {
            get {
                return this.maxVoltageLevelField;
            }
            set {
                this.maxVoltageLevelField = value;
                this.RaisePropertyChanged("MaxVoltageLevel");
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public partial class SupervisionRange : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string stateField;
        
        private int lowerLimitField;
        
        private int upperLimitField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string State {
            get {
                return this.stateField;
            }
            set {
                this.stateField = value;
                this.RaisePropertyChanged("State");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int LowerLimit {
            get {
                return this.lowerLimitField;
            }
            set {
                this.lowerLimitField = value;
                this.RaisePropertyChanged("LowerLimit");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int UpperLimit {
            get {
                return this.upperLimitField;
            }
            set {
                this.upperLimitField = value;
                this.RaisePropertyChanged("UpperLimit");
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public partial class SupervisedInput : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int analogLevelField;
        
        private bool analogLevelFieldSpecified;
        
        private SupervisionRange[] triggersField;
        
        private SupervisedInputCapabilities capabilitiesField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int AnalogLevel {
            get {
                return this.analogLevelField;
            }
            set {
                this.analogLevelField = value;
                this.RaisePropertyChanged("AnalogLevel");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AnalogLevelSpecified {
            get {
                return this.analogLevelFieldSpecified;
            }
            set {
                this.analogLevelFieldSpecified = value;
                this.RaisePropertyChanged("AnalogLevelSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Triggers", Order=1)]
        public SupervisionRange[] Triggers {
            get {
                return this.triggersField;
            }
            set {
                this.triggersField = value;
                this.RaisePropertyChanged("Triggers");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public SupervisedInputCapabilities Capabilities {
            get {
                return this.capabilitiesField;
            }
            set {
                this.capabilitiesField = value;
                this.RaisePropertyChanged("Capabilities");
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public partial class Properties : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string niceNameField;
        
        private string activeStateField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string NiceName {
            get {
                return this.niceNameField;
            }
            set {
                this.niceNameField = value;
                this.RaisePropertyChanged("NiceName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string ActiveState {
            get {
                return this.activeStateField;
            }
            set {
                this.activeStateField = value;
                this.RaisePropertyChanged("ActiveState");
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
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO")]
    public partial class Port : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string portIdField;
        
        private string portUsageField;
        
        private string[] supportedModesField;
        
        private string currentModeField;
        
        private string currentStateField;
        
        private bool activeField;
        
        private bool activeFieldSpecified;
        
        private Properties inputPropertiesField;
        
        private Properties outputPropertiesField;
        
        private SupervisedInput supervisedInputField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string PortId {
            get {
                return this.portIdField;
            }
            set {
                this.portIdField = value;
                this.RaisePropertyChanged("PortId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string PortUsage {
            get {
                return this.portUsageField;
            }
            set {
                this.portUsageField = value;
                this.RaisePropertyChanged("PortUsage");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("SupportedModes", Order=2)]
        public string[] SupportedModes {
            get {
                return this.supportedModesField;
            }
            set {
                this.supportedModesField = value;
                this.RaisePropertyChanged("SupportedModes");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string CurrentMode {
            get {
                return this.currentModeField;
            }
            set {
                this.currentModeField = value;
                this.RaisePropertyChanged("CurrentMode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string CurrentState {
            get {
                return this.currentStateField;
            }
            set {
                this.currentStateField = value;
                this.RaisePropertyChanged("CurrentState");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public bool Active {
            get {
                return this.activeField;
            }
            set {
                this.activeField = value;
                this.RaisePropertyChanged("Active");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ActiveSpecified {
            get {
                return this.activeFieldSpecified;
            }
            set {
                this.activeFieldSpecified = value;
                this.RaisePropertyChanged("ActiveSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public Properties InputProperties {
            get {
                return this.inputPropertiesField;
            }
            set {
                this.inputPropertiesField = value;
                this.RaisePropertyChanged("InputProperties");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public Properties OutputProperties {
            get {
                return this.outputPropertiesField;
            }
            set {
                this.outputPropertiesField = value;
                this.RaisePropertyChanged("OutputProperties");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public SupervisedInput SupervisedInput {
            get {
                return this.supervisedInputField;
            }
            set {
                this.supervisedInputField = value;
                this.RaisePropertyChanged("SupervisedInput");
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
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPortList", WrapperNamespace="http://www.axis.com/vapix/ws/AxisGPIO", IsWrapped=true)]
    public partial class GetPortListRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=0)]
        public int Limit;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=1)]
        public string StartReference;
        
        public GetPortListRequest() {
        }
        
        public GetPortListRequest(int Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPortListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisGPIO", IsWrapped=true)]
    public partial class GetPortListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisGPIO", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("Port")]
        public Port[] Port;
        
        public GetPortListResponse() {
        }
        
        public GetPortListResponse(string NextStartReference, Port[] Port) {
            this.NextStartReference = NextStartReference;
            this.Port = Port;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class AxisGPIOPortClient : System.ServiceModel.ClientBase<AxisInterface.AxisGPIOService.AxisGPIOPort>, AxisInterface.AxisGPIOService.AxisGPIOPort {
        
        public AxisGPIOPortClient() {
        }
        
        public AxisGPIOPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public AxisGPIOPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AxisGPIOPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AxisGPIOPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public AxisInterface.AxisGPIOService.ServiceCapabilities GetServiceCapabilities() {
            return base.Channel.GetServiceCapabilities();
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisGPIOService.GetPortListResponse AxisInterface.AxisGPIOService.AxisGPIOPort.GetPortList(AxisInterface.AxisGPIOService.GetPortListRequest request) {
            return base.Channel.GetPortList(request);
        }
        
        public string GetPortList(int Limit, string StartReference, out AxisInterface.AxisGPIOService.Port[] Port) {
            AxisInterface.AxisGPIOService.GetPortListRequest inValue = new AxisInterface.AxisGPIOService.GetPortListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.AxisGPIOService.GetPortListResponse retVal = ((AxisInterface.AxisGPIOService.AxisGPIOPort)(this)).GetPortList(inValue);
            Port = retVal.Port;
            return retVal.NextStartReference;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisGPIOService.GetPortResponse AxisInterface.AxisGPIOService.AxisGPIOPort.GetPort(AxisInterface.AxisGPIOService.GetPortRequest request) {
            return base.Channel.GetPort(request);
        }
        
        public AxisInterface.AxisGPIOService.Port[] GetPort(string[] PortId) {
            AxisInterface.AxisGPIOService.GetPortRequest inValue = new AxisInterface.AxisGPIOService.GetPortRequest();
            inValue.PortId = PortId;
            AxisInterface.AxisGPIOService.GetPortResponse retVal = ((AxisInterface.AxisGPIOService.AxisGPIOPort)(this)).GetPort(inValue);
            return retVal.Port;
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.AxisGPIOService.SetPortResponse AxisInterface.AxisGPIOService.AxisGPIOPort.SetPort(AxisInterface.AxisGPIOService.SetPortRequest request) {
            return base.Channel.SetPort(request);
        }
        
        public string[] SetPort(AxisInterface.AxisGPIOService.Port[] Port) {
            AxisInterface.AxisGPIOService.SetPortRequest inValue = new AxisInterface.AxisGPIOService.SetPortRequest();
            inValue.Port = Port;
            AxisInterface.AxisGPIOService.SetPortResponse retVal = ((AxisInterface.AxisGPIOService.AxisGPIOPort)(this)).SetPort(inValue);
            return retVal.PortId;
        }
    }
}
#pragma warning restore 1591
