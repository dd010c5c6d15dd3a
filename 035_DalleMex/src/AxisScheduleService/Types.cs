// Data types of the ScheduleService proxy that its messages and the controllers use.
namespace DalleMex.AxisScheduleService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/schedule")]
    public partial class Schedule {
        public string token { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ScheduleDefinition { get; set; }
        public string ExceptionScheduleDefinition { get; set; }
    }

}
