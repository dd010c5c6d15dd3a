// Service contract and message contracts of the IdPointServiceLegacy proxy that its client uses (rebuilt from the client).
namespace AxisInterface.IdPointServiceLegacy {

    /// <summary>
    /// The list operations page through id points, the Get operations look them up by token arrays,
    /// and Set and Remove change them. The last three operations use plain parameters and return
    /// values instead of message contract classes.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    public interface IdPointPort {
        /// <summary>
        /// This call follows ONVIF list paging. The caller passes the NextStartReference of one
        /// response as the StartReference of the next request and stops when none is returned.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/GetIdPointInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointInfoListResponse GetIdPointInfoList(GetIdPointInfoListRequest request);
        /// <summary>
        /// This call takes a Token array and returns IdPointInfo items for those tokens.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/GetIdPointInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointInfoResponse GetIdPointInfo(GetIdPointInfoRequest request);
        /// <summary>
        /// This call pages the same way as GetIdPointInfoList, using Limit and StartReference.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/GetIdPointList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointListResponse GetIdPointList(GetIdPointListRequest request);
        /// <summary>
        /// This call takes a Token array and returns full IdPoint items for those tokens.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/GetIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIdPointResponse GetIdPoint(GetIdPointRequest request);
        /// <summary>
        /// This call sends IdPoint items and receives a Token array in return.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/SetIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetIdPointResponse SetIdPoint(SetIdPointRequest request);
        /// <summary>
        /// String tokens go in, and a successful reply is only the empty RemoveIdPointResponse
        /// wrapper.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/RemoveIdPoint", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIdPointResponse RemoveIdPoint(RemoveIdPointRequest request);
        /// <summary>
        /// With no message contract, WCF builds the request and reply wrappers from the operation
        /// name. Because the call has no parameters, the request is an empty GetServiceCapabilities
        /// element.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/GetServiceCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AxisInterface.IdPointServiceLegacy.ServiceCapabilities GetServiceCapabilities();
        /// <summary>
        /// Token is a plain parameter, so its name is the element name on the wire, and renaming
        /// the parameter changes the message.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/GetIdPointCapabilities", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AxisInterface.IdPointServiceLegacy.IdPointCapabilities GetIdPointCapabilities(string Token);
        /// <summary>
        /// The call returns void but is not marked one-way, so it still waits for the reply and
        /// raises faults. Each parameter becomes an element named after it, written in declared
        /// order.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/idpoint/wsdl/FeedbackMessage", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        void FeedbackMessage(string Token, AxisInterface.IdPointServiceLegacy.IdPointFeedback Profile, string OtherProfile, string Message, AxisInterface.IdPointServiceLegacy.BinaryData Graphics, AxisInterface.IdPointServiceLegacy.BinaryData Audio);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoList", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointInfoListRequest {
        /// <summary>
        /// Limit is nullable, so the caller can leave it unset.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        public System.Nullable<int> Limit;
        /// <summary>
        /// StartReference is left null for the first page and holds the previous NextStartReference
        /// for each page after that.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoListResponse", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointInfoListResponse {
        /// <summary>
        /// This value is fed back as StartReference to fetch the next page, and when none is
        /// returned the caller stops paging.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        public string NextStartReference;
        /// <summary>
        /// Each IdPointInfo element in this page becomes one array item, so an empty page can leave
        /// the array null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointInfo")]
        public AxisInterface.IdPointServiceLegacy.IdPointInfo[] IdPointInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfo", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointInfoRequest {
        /// <summary>
        /// Each requested token is written as its own Token element inside the GetIdPointInfo
        /// wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointInfoResponse", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointInfoResponse {
        /// <summary>
        /// The items come back as repeated IdPointInfo elements, and the array can be null when
        /// none arrive.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointInfo")]
        public AxisInterface.IdPointServiceLegacy.IdPointInfo[] IdPointInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointList", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointListRequest {
        /// <summary>
        /// Limit is nullable, as in GetIdPointInfoListRequest, so it can be left unset.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        public System.Nullable<int> Limit;
        /// <summary>
        /// StartReference is null for the first page and holds the previous NextStartReference for
        /// each page after that.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPoint", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointRequest {
        /// <summary>
        /// Each requested token is written as its own Token element inside the GetIdPoint wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointResponse", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class GetIdPointResponse {
        /// <summary>
        /// Each IdPoint element in the reply becomes one array item.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdPoint")]
        public AxisInterface.IdPointServiceLegacy.IdPoint[] IdPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPoint", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class SetIdPointRequest {
        /// <summary>
        /// Each item to set is written as its own IdPoint element, so a null array sends only the
        /// wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdPoint")]
        public AxisInterface.IdPointServiceLegacy.IdPoint[] IdPoint;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPointResponse", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class SetIdPointResponse {
        /// <summary>
        /// The tokens come back as repeated Token elements, and the array can be null when none
        /// arrive.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPoint", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class RemoveIdPointRequest {
        /// <summary>
        /// Each token to remove is written as its own Token element inside the RemoveIdPoint
        /// wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPointResponse", WrapperNamespace="http://www.onvif.org/ver10/idpoint/wsdl", IsWrapped=true)]
    public partial class RemoveIdPointResponse {
    }
}
