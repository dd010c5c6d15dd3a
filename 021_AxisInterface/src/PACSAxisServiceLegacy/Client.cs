// Service contract and client of the PACSAxisServiceLegacy proxy, with the operations that AxisController calls.
namespace AxisInterface.PACSAxisServiceLegacy {

    /// <summary>
    /// This is a one-operation contract with the same namespace and action as
    /// GetCredentialStatistics in PACSAxisService, but it is bound to this namespace's own
    /// CredentialStatistics type.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/pacs")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface PACSAxisPort {
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/pacs/GetCredentialStatistics", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="CredentialStatistics")]
        CredentialStatistics GetCredentialStatistics();
    }

    public partial class PACSAxisPortClient : System.ServiceModel.ClientBase<PACSAxisPort>, PACSAxisPort {
        /// <summary>
        /// The binding and address come from the caller, and the one method forwards to Channel
        /// unchanged.
        /// </summary>
        public PACSAxisPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        public CredentialStatistics GetCredentialStatistics() { return Channel.GetCredentialStatistics(); }
    }
}
