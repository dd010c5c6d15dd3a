using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;
using System.ServiceModel;

namespace AxisInterface.PACSAxisService
{
    [DebuggerStepThrough()]
    [GeneratedCode("System.ServiceModel", "4.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContract(WrapperName = "GetAreaListResponse", WrapperNamespace = "http://www.axis.com/vapix/ws/pacs", IsWrapped = true)]
    public class GetAreaListResponse
    {

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 0)]
        public string NextStartReference;

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 1)]
        [XmlElement("Area")]
        public Area[] Area;

        public GetAreaListResponse()
        {
        }

        public GetAreaListResponse(string NextStartReference, Area[] Area)
        {
            this.NextStartReference = NextStartReference;
            this.Area = Area;
        }
    }
}
