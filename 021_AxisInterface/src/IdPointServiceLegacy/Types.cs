// Data types of the IdPointServiceLegacy proxy that its messages and the controllers use.
namespace AxisInterface.IdPointServiceLegacy {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public partial class BinaryData {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public partial class IdPoint {
        /// <summary>
        /// token is spelled in lower case, so the XmlSerializer reads and writes it as a token
        /// element with that exact spelling. Renaming the property changes the XML element name.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Location { get; set; }
        public string Area { get; set; }
        public string Action { get; set; }
        /// <summary>
        /// Timeout and HeartbeatInterval are kept as raw strings, so whatever text the message
        /// carries passes through here without being parsed or checked.
        /// </summary>
        public string Timeout { get; set; }
        public string HeartbeatInterval { get; set; }
        public string EndOfPIN { get; set; }
        /// <summary>
        /// MinPINSize defaults to 0 as an int. Under the XmlSerializer's Specified convention, the
        /// paired bool decides whether the element is written, and it is set when the element is
        /// read. A false flag therefore means the value is absent, not a size of 0. MaxPINSize
        /// works the same way.
        /// </summary>
        public int MinPINSize { get; set; }
        public bool MinPINSizeSpecified { get; set; }
        public int MaxPINSize { get; set; }
        public bool MaxPINSizeSpecified { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public partial class IdPointCapabilities {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public partial class IdPointFeedback {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public partial class IdPointInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public partial class ServiceCapabilities {
    }

}
