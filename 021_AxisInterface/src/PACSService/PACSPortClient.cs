// The ONVIF access-control client under the name AxisController gives its access-level connection.
namespace AxisInterface.PACSService {
    public partial class PACSPortClient : AxisInterface.PACSServiceLegacy.PACSPortClient {
        public PACSPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
    }
}
