// Data types of the UserServiceLegacy proxy that its messages and the controllers use.
namespace AxisInterface.UserServiceLegacy {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl")]
    public partial class DataEntity {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl")]
    public partial class ServiceCapabilities {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl")]
    public partial class User {
        /// <summary>
        /// XmlSerializer uses the property name as the element name, so the lower-case name must
        /// stay as it is to match the wire element.
        /// </summary>
        public string token { get; set; }
        /// <summary>
        /// Attribute here means the class below in this namespace, not System.Attribute. Each item
        /// is written as a repeated Attribute element directly inside User.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Attribute")]
        public Attribute[] Attribute { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/user/wsdl")]
    public partial class Attribute {
        public string Name { get; set; }
        public string Value { get; set; }
    }
}
