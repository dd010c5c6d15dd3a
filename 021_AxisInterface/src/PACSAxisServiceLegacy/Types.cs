// Data types of the PACSAxisServiceLegacy proxy that its messages and the controllers use.
namespace AxisInterface.PACSAxisServiceLegacy {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    public partial class CredentialStatistics {
        public int NumberOfCredentials { get; set; }
        public int NumberOfDisabledCredentials { get; set; }
    }

}
