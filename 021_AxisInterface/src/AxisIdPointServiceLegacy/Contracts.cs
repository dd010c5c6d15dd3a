// Service contract and message contracts of the AxisIdPointServiceLegacy proxy that its client uses (rebuilt from the client).
namespace AxisInterface.AxisIdPointServiceLegacy {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationListRequest {
        /// <summary>
        /// Order=0 puts Limit first inside the GetIdPointConfigurationList wrapper element, and the
        /// serializer writes body members in Order sequence, so swapping the Order values changes
        /// the element order on the wire. Limit is an int?, so a caller can leave it null instead
        /// of picking a number.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public int? Limit;
        /// <summary>
        /// Paging cursor for the list call, written after Limit because of Order=1; it pairs with
        /// NextStartReference in GetIdPointConfigurationListResponse, whose value a caller can pass
        /// back here for a follow-up request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationListResponse {
        /// <summary>
        /// Returned cursor, placed ahead of the configurations by Order=0; copy it into
        /// StartReference of a new GetIdPointConfigurationListRequest to continue the listing.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string NextStartReference;
        /// <summary>
        /// XmlElementAttribute makes each array item a repeated sibling IdPointConfiguration
        /// element directly in the response wrapper, with no enclosing array element; without it
        /// the serializer would expect a container element named after the field and would read
        /// none of the items.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")]
        public AxisInterface.AxisIdPointServiceLegacy.IdPointConfiguration[] IdPointConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationRequest {
        /// <summary>
        /// A string array written as repeated Token elements, so one request can name several
        /// IdPoint configurations; the response carries its results in an IdPointConfiguration
        /// array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationResponse {
        /// <summary>
        /// Same element name and item type as the list response's array, but with no
        /// NextStartReference, so configurations asked for by token come back without a paging
        /// cursor.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")]
        public AxisInterface.AxisIdPointServiceLegacy.IdPointConfiguration[] IdPointConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPointConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdPointConfigurationRequest {
        /// <summary>
        /// Full IdPointConfiguration objects go out as repeated IdPointConfiguration elements; each
        /// object's token, DeviceUUID, Configuration and IdDataConfiguration properties are
        /// serialized inside it in the IdPoint namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdPointConfiguration")]
        public AxisInterface.AxisIdPointServiceLegacy.IdPointConfiguration[] IdPointConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdPointConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdPointConfigurationResponse {
        /// <summary>
        /// The set response carries only strings under repeated Token elements; nothing in this
        /// contract ties each string to an item of the request array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPointConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdPointConfigurationRequest {
        /// <summary>
        /// Removal names configurations only by the strings in Token;
        /// RemoveIdPointConfigurationResponse has no members, so a call that returns without an
        /// exception is the only result a caller gets.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdPointConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdPointConfigurationResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationInfo", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationInfoRequest {
        /// <summary>
        /// Unlike GetIdPointConfigurationRequest, this request holds a single Token string, sent as
        /// one Token element rather than a repeated array.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdPointConfigurationInfoResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdPointConfigurationInfoResponse {
        /// <summary>
        /// Items arrive as repeated ConfigurationInfo elements; the ConfigurationInfo type declares
        /// no members, so each element deserializes to an empty object and any child content in it
        /// is not mapped.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("ConfigurationInfo")]
        public AxisInterface.AxisIdPointServiceLegacy.ConfigurationInfo[] ConfigurationInfo;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetLastCredential", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetLastCredentialRequest {
        /// <summary>
        /// A single Token string, as in GetIdPointConfigurationInfoRequest; the reply is read as
        /// IdData items rather than a configuration.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetLastCredentialResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetLastCredentialResponse {
        /// <summary>
        /// Each IdData item is a Name/Value string pair read from one of the repeated IdData
        /// elements in the response wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdData")]
        public AxisInterface.AxisIdPointServiceLegacy.IdData[] IdData;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationListRequest {
        /// <summary>
        /// Paging fields for the IdData configuration list use the same layout as
        /// GetIdPointConfigurationListRequest: Limit at Order=0, then StartReference at Order=1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public int? Limit;
        /// <summary>
        /// Set this from NextStartReference of a previous GetIdDataConfigurationListResponse to
        /// continue past the page that response returned.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        public string StartReference;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationListResponse {
        /// <summary>
        /// Cursor for the IdData configuration listing, placed before the items by Order=0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        public string NextStartReference;
        /// <summary>
        /// Repeated IdDataConfiguration elements, each holding token, Name, Description,
        /// InputBitlength and IdDataFieldMap children as the data type declares them.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")]
        public AxisInterface.AxisIdPointServiceLegacy.IdDataConfiguration[] IdDataConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationRequest {
        /// <summary>
        /// Tokens of the IdData configurations to fetch, written as repeated Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetIdDataConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class GetIdDataConfigurationResponse {
        /// <summary>
        /// Same item element and type as the list response, without a paging cursor.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")]
        public AxisInterface.AxisIdPointServiceLegacy.IdDataConfiguration[] IdDataConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdDataConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdDataConfigurationRequest {
        /// <summary>
        /// Whole IdDataConfiguration objects to store; InputBitlength is a non-nullable int, so an
        /// item whose caller never set it still sends 0.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("IdDataConfiguration")]
        public AxisInterface.AxisIdPointServiceLegacy.IdDataConfiguration[] IdDataConfiguration;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="SetIdDataConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class SetIdDataConfigurationResponse {
        /// <summary>
        /// Strings the device returns for the stored IdData configurations, read from repeated
        /// Token elements.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdDataConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdDataConfigurationRequest {
        /// <summary>
        /// Tokens of the IdData configurations to delete; RemoveIdDataConfigurationResponse is
        /// empty, so success shows only as a reply without a SOAP fault.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Token")]
        public string[] Token;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveIdDataConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/IdPoint", IsWrapped=true)]
    public partial class RemoveIdDataConfigurationResponse {
    }
}
