// Data types of the AxisIOService proxy that its messages and the controllers use.
namespace DalleMex.AxisIOService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo")]
    public partial class IoUser {
        public string token { get; set; }
        public string Type { get; set; }
        public string Usage { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo")]
    public partial class PinInfo {
    }

}
