using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceModel;
using System.Xml.Serialization;

namespace AxisInterface.DoorControlServiceLegacy
{
    [DebuggerStepThrough]
    [GeneratedCode("System.ServiceModel", "4.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContract(WrapperName = "AccessDoor", WrapperNamespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped = true)]
    public class AccessDoorRequest
    {
        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 0)]
        public string Token;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 1)]
        [XmlElement(IsNullable = true)]
        public bool? UseExtendedTime;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 2)]
        [XmlElement(DataType = "duration", IsNullable = true)]
        public string AccessTime;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 3)]
        [XmlElement(DataType = "duration", IsNullable = true)]
        public string OpenTooLongTime;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 4)]
        [XmlElement(DataType = "duration", IsNullable = true)]
        public string PreAlarmTime;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 5)]
        [XmlElement(IsNullable = true)]
        public AccessDoorExtension Extension;

        public AccessDoorRequest()
        {
        }

        public AccessDoorRequest(string Token, bool? UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, AccessDoorExtension Extension)
        {
            this.Token = Token;
            this.UseExtendedTime = UseExtendedTime;
            this.AccessTime = AccessTime;
            this.OpenTooLongTime = OpenTooLongTime;
            this.PreAlarmTime = PreAlarmTime;
            this.Extension = Extension;
        }
    }
}
