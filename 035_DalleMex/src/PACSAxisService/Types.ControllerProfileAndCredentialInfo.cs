// Data types of the PACSAxisService proxy that the proxy declares and the controllers do not read.
namespace DalleMex.PACSAxisService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessControllerConfiguration {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessControllerInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessProfileInfo {
        /// <summary>
        /// Unlike the empty types around it, AccessProfileInfo carries token, Name and Description.
        /// XmlSerializer writes each one as a child element in the pacs namespace under the exact
        /// property name, so the lowercase token element keeps its case. Any of them that is null
        /// is left out.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class CredentialInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class IdMatchOperator {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class DataEntity {
    }
}
