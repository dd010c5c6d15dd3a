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
    [MessageContract(WrapperName = "GetAntipassbackDataListResponse", WrapperNamespace = "http://www.axis.com/vapix/ws/pacs", IsWrapped = true)]
    public class GetAntipassbackDataListResponse
    {

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 0)]
        public string NextStartReference;

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 1)]
        [XmlElement("AntipassbackData")]
        public AntipassbackData[] AntipassbackData;

        public GetAntipassbackDataListResponse()
        {
        }

        public GetAntipassbackDataListResponse(string NextStartReference, AntipassbackData[] AntipassbackData)
        {
            this.NextStartReference = NextStartReference;
            this.AntipassbackData = AntipassbackData;
        }
    }
}
