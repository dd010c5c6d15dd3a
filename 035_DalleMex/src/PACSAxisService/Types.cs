// Data types of the PACSAxisService proxy that its messages and the controllers use.
namespace DalleMex.PACSAxisService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessController {
        /// <summary>
        /// XmlSerializer writes each property as a child element of the same name in the pacs
        /// namespace, so token stays lowercase on the wire, and a null string is not written at
        /// all.
        /// </summary>
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// With XmlElement on an array, each item becomes a repeated AccessPoint element directly
        /// under AccessController, with no wrapping element. A null or empty array writes none.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("AccessPoint")]
        public string[] AccessPoint { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessPoint {
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// Enabled is a bool value type, so unlike the strings around it, it is always written, as
        /// true or false.
        /// </summary>
        public bool Enabled { get; set; }
        public string Action { get; set; }
        public string AreaFrom { get; set; }
        public string AreaTo { get; set; }
        public string Entity { get; set; }
        /// <summary>
        /// An XmlQualifiedName is written as a prefixed name with its namespace declared, and is
        /// read back as a name plus namespace.
        /// </summary>
        public System.Xml.XmlQualifiedName EntityType { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("AuthenticationProfile")]
        public string[] AuthenticationProfile { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("IdPointDevice")]
        public IdPointDevice[] IdPointDevice { get; set; }
        /// <summary>
        /// Attribute here is the Name/Value data type declared in this namespace, not
        /// System.Attribute. Its items are repeated Attribute elements.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Attribute")]
        public Attribute[] Attribute { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessProfile {
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public bool Enabled { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("Schedule")]
        public string[] Schedule { get; set; }
        /// <summary>
        /// Each AccessPolicy item carries its own AccessPoint string and Schedule list, beside the
        /// Schedule strings held directly on the profile.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("AccessPolicy")]
        public AccessPolicy[] AccessPolicy { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AntipassbackData {
        public string CredentialToken { get; set; }
        public string CurrentArea { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class Area {
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AuthenticationProfile {
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("Schedule")]
        public string[] Schedule { get; set; }
        /// <summary>
        /// IdFactor items hold the IdData name, the operator name and the operator value as plain
        /// strings. Nothing in these types ties them to a credential's IdData.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("IdFactor")]
        public IdFactor[] IdFactor { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AuthenticationProfileInfo {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class Credential {
        /// <summary>
        /// Credential refers to its user and its access profiles only through token strings
        /// (UserToken, CredentialAccessProfile.AccessProfile), not through object references.
        /// </summary>
        public string token { get; set; }
        public string Description { get; set; }
        public string UserToken { get; set; }
        public bool Enabled { get; set; }
        /// <summary>
        /// Status is serialized by member name. A new Credential starts with Enabled, which is the
        /// enum's zero value.
        /// </summary>
        public CredentialStatusEnum Status { get; set; }
        public System.DateTime ValidFrom { get; set; }
        /// <summary>
        /// XmlSerializer pairs ValidFromSpecified with ValidFrom by name: while it is false,
        /// ValidFrom is not written, and reading a ValidFrom element sets it true. ValidToSpecified
        /// works the same way for ValidTo.
        /// </summary>
        public bool ValidFromSpecified { get; set; }
        public System.DateTime ValidTo { get; set; }
        public bool ValidToSpecified { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("IdData")]
        public IdData[] IdData { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("Attribute")]
        public Attribute[] Attribute { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("CredentialAccessProfile")]
        public CredentialAccessProfile[] CredentialAccessProfile { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class CredentialStatistics {
        public int NumberOfCredentials { get; set; }
        public int NumberOfDisabledCredentials { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class IdData {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class NameValue {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class IdFactor {
        public string IdDataName { get; set; }
        public string IdMatchOperatorName { get; set; }
        public string OperatorValue { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class CredentialAccessProfile {
        public System.DateTime ValidFrom { get; set; }
        /// <summary>
        /// XmlIgnore keeps the flag itself off the wire. XmlSerializer still uses it to decide
        /// whether ValidFrom is written and to mark ValidFrom as present on read, and ValidTo works
        /// alike.
        /// </summary>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ValidFromSpecified { get; set; }
        public System.DateTime ValidTo { get; set; }
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ValidToSpecified { get; set; }
        public string AccessProfile { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("Any")]
        public System.Xml.XmlElement[] Any { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class IdPointDevice {
        /// <summary>
        /// Each IdPointDevice element on an AccessPoint carries a single IdPoint child string.
        /// </summary>
        public string IdPoint { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class AccessPolicy {
        /// <summary>
        /// AccessPoint here is a plain string, not the AccessPoint type declared above.
        /// </summary>
        public string AccessPoint { get; set; }
        [System.Xml.Serialization.XmlElementAttribute("Schedule")]
        public string[] Schedule { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class Attribute {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// With XmlType on the enum, its values are read and written as the member names Enabled and
    /// Disabled. Any other text makes XmlSerializer fail to deserialize.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public enum CredentialStatusEnum { Enabled, Disabled }
}
