// Data types of the AxisIdPointServiceLegacy proxy that its messages and the controllers use.
namespace AxisInterface.AxisIdPointServiceLegacy {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class Configuration {
        /// <summary>
        /// XmlSerializer writes Name and then Value as child elements in the IdPoint namespace, in
        /// declaration order, so reordering these properties changes the XML.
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
        /// The lower-case token is also the element name, because no XmlElementAttribute renames
        /// it; XML names are case-sensitive, so renaming the property changes which element is
        /// written and read.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// A non-nullable int, so it is always written, and it reads as 0 when the element is
        /// absent.
        /// </summary>
        public int InputBitlength { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("IdDataFieldMap")]
        public IdDataFieldMap[] IdDataFieldMap { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdPointConfiguration {
        public string token { get; set; }
        public string DeviceUUID { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("Configuration")]
        public Configuration[] Configuration { get; set; }
        /// <summary>
        /// Plain strings, each in its own repeated IdDataConfiguration element, not nested
        /// IdDataConfiguration objects.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")]
        public string[] IdDataConfiguration { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    public partial class IdDataFieldMap {
        public string Map { get; set; }
        public string Name { get; set; }
        public IdDataEncoding Encoding { get; set; }
    }

}
