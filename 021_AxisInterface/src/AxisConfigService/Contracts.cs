// Service contract of the AxisConfigService proxy (its client has no operations).
namespace AxisInterface.AxisConfigService {
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/config")]
    public interface AxisConfigPort {
    }
}
