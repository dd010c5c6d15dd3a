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
    public class IoAssignmentError : INotifyPropertyChanged {
        
        private string ioNameField;
        private string ioModeField;
        private IoUser ioUserField;
        private IoAssignmentErrorCode errorField;
        private XmlElement[] anyField;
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

        [XmlElement(Order = 1)]
        public string IoMode {
            get {
                return ioModeField;
            }
            set {
                ioModeField = value;
                RaisePropertyChanged("IoMode");
            }
        }
        
        [XmlElement(Order = 2)]
        public IoUser IoUser {
            get {
                return ioUserField;
            }
            set {
                ioUserField = value;
                RaisePropertyChanged("IoUser");
            }
        }
        
        [XmlElement(Order = 3)]
        public IoAssignmentErrorCode Error {
            get {
                return errorField;
            }
            set {
                errorField = value;
                RaisePropertyChanged("Error");
            }
        }

        [XmlAnyElement(Order = 4)]
        public XmlElement[] Any {
            get {
                return anyField;
            }
            set {
                anyField = value;
                RaisePropertyChanged("Any");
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
