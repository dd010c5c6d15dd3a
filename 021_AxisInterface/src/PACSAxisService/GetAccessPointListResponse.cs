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
    [MessageContract(WrapperName = "GetAccessPointListResponse", WrapperNamespace = "http://www.axis.com/vapix/ws/pacs", IsWrapped = true)]
    public class GetAccessPointListResponse
    {

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 0)]
        public string NextStartReference;

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 1)]
        [XmlElement("AccessPoint")]
        public AccessPoint[] AccessPoint;

        public GetAccessPointListResponse()
        {
        }

        public GetAccessPointListResponse(string NextStartReference, AccessPoint[] AccessPoint)
        {
            this.NextStartReference = NextStartReference;
            this.AccessPoint = AccessPoint;
        }
    }
}
