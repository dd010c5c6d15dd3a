// Service contract and message contracts of the AxisIOService proxy that its client uses (rebuilt from the client).
namespace DalleMex.AxisIOService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIoAssignmentList", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class GetIoAssignmentListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIoAssignmentListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class GetIoAssignmentListResponse {
        /// <summary>
        /// The array is flattened: every IoAssignment element directly inside the
        /// GetIoAssignmentListResponse wrapper becomes one entry.
        /// AxisIoPortClient.GetIoAssignmentList returns this field unchanged, so its callers must
        /// handle whatever the reply left here, including an empty reply.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IoAssignment")]
        public IoAssignment[] IoAssignment;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIoUserInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class GetIoUserInfoListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIoUserInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class GetIoUserInfoListResponse {
        /// <summary>
        /// Same flattened pattern for IoUserInfo; GetIoUserInfoList hands this array straight back
        /// to its caller.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IoUserInfo")]
        public IoUserInfo[] IoUserInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIoInfoList", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class GetIoInfoListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIoInfoListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class GetIoInfoListResponse {
        /// <summary>
        /// Read by GetIoInfoList and returned as is. Each IoInfo carries a port name, its IoMode
        /// values and its PinInfo entries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IoInfo")]
        public IoInfo[] IoInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIoAssignment", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class SetIoAssignmentRequest {
        /// <summary>
        /// AxisIoPortClient.SetIoAssignment copies its argument here before the call. Each entry is
        /// then sent as a sibling IoAssignment element inside the SetIoAssignment wrapper, in array
        /// order.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IoAssignment")]
        public IoAssignment[] IoAssignment;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIoAssignmentResponse", WrapperNamespace="http://www.axis.com/vapix/ws/AxisIo", IsWrapped=true)]
    public partial class SetIoAssignmentResponse {
        /// <summary>
        /// SetIoAssignment returns this array. Each IoAssignmentError carries IoName, IoMode and
        /// IoUser beside its Error code, which lets a caller relate a failure to what it sent.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IoAssignmentError")]
        public IoAssignmentError[] IoAssignmentError;
    }
}
