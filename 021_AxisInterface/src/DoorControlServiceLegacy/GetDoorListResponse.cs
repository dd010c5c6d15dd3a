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
    [MessageContract(WrapperName = "GetDoorListResponse", WrapperNamespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped = true)]
    public class GetDoorListResponse
    {
        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 0)]
        public string NextStartReference;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 1)]
        [XmlElement("Door")]
        public Door[] Door;

        public GetDoorListResponse()
        {
        }

        public GetDoorListResponse(string NextStartReference, Door[] Door)
        {
            this.NextStartReference = NextStartReference;
            this.Door = Door;
        }
    }
}
