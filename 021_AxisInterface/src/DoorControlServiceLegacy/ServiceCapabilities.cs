namespace AxisInterface.DoorControlServiceLegacy {
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    public partial class ServiceCapabilities : object, System.ComponentModel.INotifyPropertyChanged {
        
        private System.Xml.XmlElement[] anyField;
        
        private uint maxLimitField;
        
        private bool getDoorSupportedField;
        
        private bool getDoorSupportedFieldSpecified;
        
        private bool setDoorSupportedField;
        
        private bool setDoorSupportedFieldSpecified;
        
        private bool priorityConfigurationSupportedField;
        
        private bool priorityConfigurationSupportedFieldSpecified;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
        [System.Xml.Serialization.XmlAnyElementAttribute(Order=0)]
        public System.Xml.XmlElement[] Any {
            get {
                return this.anyField;
            }
            set {
                this.anyField = value;
                this.RaisePropertyChanged("Any");
            }
        }
        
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
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool GetDoorSupported {
            get {
                return this.getDoorSupportedField;
            }
            set {
                this.getDoorSupportedField = value;
                this.RaisePropertyChanged("GetDoorSupported");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool GetDoorSupportedSpecified {
            get {
                return this.getDoorSupportedFieldSpecified;
            }
            set {
                this.getDoorSupportedFieldSpecified = value;
                this.RaisePropertyChanged("GetDoorSupportedSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool SetDoorSupported {
            get {
                return this.setDoorSupportedField;
            }
            set {
                this.setDoorSupportedField = value;
                this.RaisePropertyChanged("SetDoorSupported");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SetDoorSupportedSpecified {
            get {
                return this.setDoorSupportedFieldSpecified;
            }
            set {
                this.setDoorSupportedFieldSpecified = value;
                this.RaisePropertyChanged("SetDoorSupportedSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool PriorityConfigurationSupported {
            get {
                return this.priorityConfigurationSupportedField;
            }
            set {
                this.priorityConfigurationSupportedField = value;
                this.RaisePropertyChanged("PriorityConfigurationSupported");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool PriorityConfigurationSupportedSpecified {
            get {
                return this.priorityConfigurationSupportedFieldSpecified;
            }
            set {
                this.priorityConfigurationSupportedFieldSpecified = value;
                this.RaisePropertyChanged("PriorityConfigurationSupportedSpecified");
            }
        }
        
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
}
