// Data types of the AxisIdPointService proxy that its messages and the controllers use.
namespace DalleMex.AxisIdPointService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class BinaryData {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class Configuration {
        /// <summary>
        /// Plain public properties with no attributes, so XmlSerializer writes each as a child
        /// element named exactly as the property, in declaration order.
        /// </summary>
        public string Name { get; set; }
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class ConfigurationInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdData {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdDataConfiguration {
        /// <summary>
        /// The lowercase name matters: with no XmlElement override the element is written and read
        /// as token, so renaming the property would change the XML.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public int InputBitlength { get; set; }
        /// <summary>
        /// Each map entry becomes its own IdDataFieldMap element directly under the configuration,
        /// with no wrapping array element around them.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("IdDataFieldMap")]
        public IdDataFieldMap[] IdDataFieldMap { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdPoint {
        public string token { get; set; }
        public string Name { get; set; }
        public string Location { get; set; }
        public string Area { get; set; }
        public string Action { get; set; }
        /// <summary>
        /// Timeout and HeartbeatInterval stay as strings, so the text from the service passes
        /// through unparsed.
        /// </summary>
        public string Timeout { get; set; }
        public string HeartbeatInterval { get; set; }
        public string EndOfPIN { get; set; }
        public int MinPINSize { get; set; }
        /// <summary>
        /// XmlSerializer writes MinPINSize only when this flag is true and sets the flag when the
        /// element is read; a nonzero MinPINSize with the flag false is dropped.
        /// </summary>
        public bool MinPINSizeSpecified { get; set; }
        public int MaxPINSize { get; set; }
        /// <summary>
        /// Same rule for MaxPINSize.
        /// </summary>
        public bool MaxPINSizeSpecified { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdPointCapabilities {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdPointInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class ServiceCapabilities {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdDataFieldMap {
        public string Map { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Non-nullable with no Specified flag, so it is always written; a new map defaults to
        /// BinLE2Int, the member with value 0.
        /// </summary>
        public IdDataEncoding Encoding { get; set; }
    }

    /// <summary>
    /// Members serialize by name, for example Hex as the text Hex, so renaming a member changes the
    /// wire value.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public enum IdDataEncoding { BinLE2Int, Bin, BinBE2Int, Hex }
}
