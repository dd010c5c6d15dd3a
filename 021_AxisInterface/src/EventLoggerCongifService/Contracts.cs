// Service contract and message contracts of the EventLoggerCongifService proxy that its client uses (rebuilt from the client).
namespace AxisInterface.EventLoggerCongifService {

    /// <summary>
    /// The contract has two parallel groups of operations, one for ignore filters and one for alarm
    /// filters, and each group has a set, a remove and a list call. The interface name together
    /// with this namespace forms the qualified contract name.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig")]
    public interface EventLoggerConfigPort {
        /// <summary>
        /// Action is sent as the SOAP action of the request. ReplyAction "*" accepts a reply with
        /// any action, and SupportFaults makes SOAP faults go through the XmlSerializer too. This
        /// call sends IgnoreFilter items and gets back string tokens.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLoggerConfig/SetIgnoreFilter", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetIgnoreFilterResponse SetIgnoreFilter(SetIgnoreFilterRequest request);
        /// <summary>
        /// This call takes the same string-token array shape that SetIgnoreFilter returns. Its
        /// response class has no body members, so a successful reply is only the empty
        /// RemoveIgnoreFilterResponse wrapper.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLoggerConfig/RemoveIgnoreFilter", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIgnoreFilterResponse RemoveIgnoreFilter(RemoveIgnoreFilterRequest request);
        /// <summary>
        /// The request class has no members, so the call sends an empty GetIgnoreFilterList wrapper
        /// element. The reply lists the filters as IgnoreFilter items.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLoggerConfig/GetIgnoreFilterList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetIgnoreFilterListResponse GetIgnoreFilterList(GetIgnoreFilterListRequest request);
        /// <summary>
        /// This mirrors SetIgnoreFilter for AlarmFilter items, with the same action and fault
        /// rules.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLoggerConfig/SetAlarmFilter", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        SetAlarmFilterResponse SetAlarmFilter(SetAlarmFilterRequest request);
        /// <summary>
        /// This mirrors RemoveIgnoreFilter: string tokens go in and an empty wrapper comes back.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLoggerConfig/RemoveAlarmFilter", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveAlarmFilterResponse RemoveAlarmFilter(RemoveAlarmFilterRequest request);
        /// <summary>
        /// This mirrors GetIgnoreFilterList: an empty request goes out and AlarmFilter items come
        /// back.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/EventLoggerConfig/GetAlarmFilterList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        GetAlarmFilterListResponse GetAlarmFilterList(GetAlarmFilterListRequest request);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIgnoreFilter", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class SetIgnoreFilterRequest {
        /// <summary>
        /// With IsWrapped, the body is one SetIgnoreFilter element. XmlElement("Filter") writes
        /// each array item as a sibling Filter element inside it, with no outer array element, so
        /// two filters give two Filter elements and a null array writes none. Order 0 fixes its
        /// place in the wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Filter")]
        public IgnoreFilter[] Filter;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIgnoreFilterResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class SetIgnoreFilterResponse {
        /// <summary>
        /// Each returned Token element becomes one string. When no Token element arrives, the array
        /// can be null rather than empty, so check it before indexing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIgnoreFilter", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class RemoveIgnoreFilterRequest {
        /// <summary>
        /// The tokens go out as repeated Token elements inside the RemoveIgnoreFilter wrapper, in
        /// the same form the Set responses return them.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIgnoreFilterResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class RemoveIgnoreFilterResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIgnoreFilterList", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class GetIgnoreFilterListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIgnoreFilterListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class GetIgnoreFilterListResponse {
        /// <summary>
        /// Each Filter element in the reply becomes one IgnoreFilter. When the list is empty, the
        /// array can be null rather than zero-length.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Filter")]
        public IgnoreFilter[] Filter;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAlarmFilter", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class SetAlarmFilterRequest {
        /// <summary>
        /// AlarmFilter items are written as repeated Filter elements in the SetAlarmFilter wrapper,
        /// so a null array sends the wrapper alone.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Filter")]
        public AlarmFilter[] Filter;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetAlarmFilterResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class SetAlarmFilterResponse {
        /// <summary>
        /// The tokens return as repeated Token elements, and the array can be null when none
        /// arrive.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAlarmFilter", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class RemoveAlarmFilterRequest {
        /// <summary>
        /// These are the tokens to remove, each written as its own Token element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveAlarmFilterResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class RemoveAlarmFilterResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAlarmFilterList", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class GetAlarmFilterListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetAlarmFilterListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/EventLoggerConfig", IsWrapped=true)]
    public partial class GetAlarmFilterListResponse {
        /// <summary>
        /// Each Filter element in the reply becomes one AlarmFilter, and the array can be null when
        /// the list is empty.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/EventLoggerConfig", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Filter")]
        public AlarmFilter[] Filter;
    }
}
