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
    [MessageContract(WrapperName = "LockDoor", WrapperNamespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped = true)]
    public class LockDoorRequest
    {
        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 0)]
        public string Token;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 1)]
        [XmlElement(IsNullable = true)]
        public string PriorityLevel;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 2)]
        [XmlElement(IsNullable = true)]
        public LockDoorExtension Extension;

        public LockDoorRequest()
        {
        }

        public LockDoorRequest(string Token, string PriorityLevel, LockDoorExtension Extension)
        {
            this.Token = Token;
            this.PriorityLevel = PriorityLevel;
            this.Extension = Extension;
        }
    }
}
