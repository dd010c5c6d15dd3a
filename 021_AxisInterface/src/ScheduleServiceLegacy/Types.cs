// Data types of the ScheduleServiceLegacy proxy that its messages and the controllers use.
namespace AxisInterface.ScheduleServiceLegacy {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/schedule/wsdl")]
    public partial class Schedule {
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ScheduleDefinition { get; set; }
        public string ExceptionScheduleDefinition { get; set; }
    }

}
