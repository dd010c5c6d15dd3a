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
    [MessageContract(WrapperName = "GetDoorInfoListResponse", WrapperNamespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped = true)]
    public class GetDoorInfoListResponse
    {
        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 0)]
        public string NextStartReference;

        [MessageBodyMember(Namespace = "http://www.onvif.org/ver10/doorcontrol/wsdl", Order = 1)]
        [XmlElement("DoorInfo")]
        public DoorInfo[] DoorInfo;

        public GetDoorInfoListResponse()
        {
        }

        public GetDoorInfoListResponse(string NextStartReference, DoorInfo[] DoorInfo)
        {
            this.NextStartReference = NextStartReference;
            this.DoorInfo = DoorInfo;
        }
    }
}
