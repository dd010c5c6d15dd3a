using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml;
using System.Xml.Serialization;

namespace DalleMex.AxisIOService
{

    [GeneratedCode("System.Xml", "4.6.1067.0")]
    [Serializable]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [XmlType(Namespace="http://www.axis.com/vapix/ws/AxisIo")]
    public class IoInfo : INotifyPropertyChanged {
        
        private string ioNameField;
        private string[] ioModeField;
        private PinInfo[] pinInfoField;
        private XmlAttribute[] anyAttrField;

        [XmlElement(Order = 0)]
        public string IoName {
            get {
                return ioNameField;
            }
            set {
                ioNameField = value;
                RaisePropertyChanged("IoName");
            }
        }
        
        [XmlElement("IoMode", Order = 1)]
        public string[] IoMode {
            get {
                return ioModeField;
            }
            set {
                ioModeField = value;
                RaisePropertyChanged("IoMode");
            }
        }
        
        [XmlElement("PinInfo", Order=2)]
        public PinInfo[] PinInfo {
            get {
                return pinInfoField;
            }
            set {
                pinInfoField = value;
                RaisePropertyChanged("PinInfo");
            }
        }

        [XmlAnyAttribute()]
        public XmlAttribute[] AnyAttr {
            get {
                return anyAttrField;
            }
            set {
                anyAttrField = value;
                RaisePropertyChanged("AnyAttr");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            PropertyChangedEventHandler propertyChanged = PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
