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
    [MessageContract(WrapperName = "GetAuthenticationProfileListResponse", WrapperNamespace = "http://www.axis.com/vapix/ws/pacs", IsWrapped = true)]
    public class GetAuthenticationProfileListResponse
    {

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 0)]
        public string NextStartReference;

        [MessageBodyMember(Namespace = "http://www.axis.com/vapix/ws/pacs", Order = 1)]
        [XmlElement("AuthenticationProfile")]
        public AuthenticationProfile[] AuthenticationProfile;

        public GetAuthenticationProfileListResponse()
        {
        }

        public GetAuthenticationProfileListResponse(string NextStartReference, AuthenticationProfile[] AuthenticationProfile)
        {
            this.NextStartReference = NextStartReference;
            this.AuthenticationProfile = AuthenticationProfile;
        }
    }
}
