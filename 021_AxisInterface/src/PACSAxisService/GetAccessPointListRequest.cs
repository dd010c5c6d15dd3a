using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;
using System;
using System.ServiceModel;

namespace AxisInterface.PACSAxisService
{
    [DebuggerStepThrough()]
    [GeneratedCode("System.ServiceModel", "4.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContract(WrapperName = "GetAccessPointList", WrapperNamespace = "http://www.axis.com/vapix/ws/pacs", IsWrapped = true)]
    public class GetAccessPointListRequest
    {

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 0)]
        [XmlElement(IsNullable = true)]
        public System.Nullable<int> Limit;

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 1)]
        public string StartReference;

        public GetAccessPointListRequest()
        {
        }

        public GetAccessPointListRequest(System.Nullable<int> Limit, string StartReference)
        {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
}
