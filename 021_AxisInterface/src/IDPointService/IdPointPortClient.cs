// The ONVIF IdPoint client under the name AxisController gives its IdPoint connection.
namespace AxisInterface.IDPointService {
    public partial class IdPointPortClient : AxisInterface.IdPointServiceLegacy.IdPointPortClient {
        public IdPointPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
    }
}
