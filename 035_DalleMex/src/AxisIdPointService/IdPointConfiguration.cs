namespace DalleMex.AxisIdPointService
{
    using System.Xml.Serialization;

    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public class IdPointConfiguration : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string deviceUUIDField;
        
        private string[] idDataConfigurationField;
        
        private Configuration[] configurationField;
        
        private string tokenField;
        
        private System.Xml.XmlAttribute[] anyAttrField;
        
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
        
        [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration", Order=1)]
        public string[] IdDataConfiguration {
            get {
                return this.idDataConfigurationField;
            }
            set {
                this.idDataConfigurationField = value;
                this.RaisePropertyChanged("IdDataConfiguration");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Configuration", Order=2)]
        public Configuration[] Configuration {
            get {
                return this.configurationField;
            }
            set {
                this.configurationField = value;
                this.RaisePropertyChanged("Configuration");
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
