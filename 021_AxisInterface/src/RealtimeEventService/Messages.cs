// Message contracts of the RealtimeEventService proxy.
namespace AxisInterface.RealtimeEventService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="PullMessages", WrapperNamespace="http://docs.oasis-open.org/wsn/b-2", IsWrapped=true)]
    public partial class PullMessagesRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="PullMessagesResponse", WrapperNamespace="http://docs.oasis-open.org/wsn/b-2", IsWrapped=true)]
    public partial class PullMessagesResponse {
    }
}
