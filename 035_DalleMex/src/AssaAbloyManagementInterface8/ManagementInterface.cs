// Message contracts of the door service router interface (svcutil shape). Only the called operations carry their
// parameters and return; the others are declared so the service contract compiles.
namespace DalleMex.AssaAbloyManagementInterface8
{
    [System.ServiceModel.MessageContractAttribute(WrapperName="confirmAccessPoint", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @confirmAccessPoint
    {
        /// <summary>
        /// Order fixes the sequence inside the confirmAccessPoint wrapper element: accessPointId
        /// first, then confirmed. The Unqualified form writes both children without a namespace,
        /// even though the wrapper element itself has one.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;
        /// <summary>
        /// A bool has no absent state here, so false is sent as an element with the value false
        /// rather than left out.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("confirmed", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public bool @confirmed;

        /// <summary>
        /// WCF needs a parameterless constructor to create message contract instances.
        /// </summary>
        public @confirmAccessPoint() { }

        /// <summary>
        /// Used by ManagementInterfaceClient.confirmAccessPoint to wrap its two arguments into one
        /// request.
        /// </summary>
        public @confirmAccessPoint(string @accessPointId, bool @confirmed)
        {
            this.@accessPointId = @accessPointId;
            this.@confirmed = @confirmed;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="confirmAccessPointResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @confirmAccessPointResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getAccessPointStatus", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getAccessPointStatus
    {
        /// <summary>
        /// The only body member. getAccessPointStatus sends one unqualified accessPointId element
        /// inside its wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;

        public @getAccessPointStatus() { }

        public @getAccessPointStatus(string @accessPointId)
        {
            this.@accessPointId = @accessPointId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getAccessPointStatusResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getAccessPointStatusResponse
    {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public accessPointStatus @return;

        public @getAccessPointStatusResponse() { }

        public @getAccessPointStatusResponse(accessPointStatus @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getStatus", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getStatus
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="getStatusResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @getStatusResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="listAllAccessPoints", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @listAllAccessPoints
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="listAllAccessPointsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @listAllAccessPointsResponse
    {
        /// <summary>
        /// An array with [XmlElement] reads each repeated return element as one AccessPoint, with
        /// no wrapping element around the list. The whole list arrives in this one reply.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("return", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public AccessPoint[] @return;

        public @listAllAccessPointsResponse() { }

        public @listAllAccessPointsResponse(AccessPoint[] @return)
        {
            this.@return = @return;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="registerCallback", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @registerCallback
    {
        /// <summary>
        /// The string goes out unchanged in the unqualified callbackUri element; this contract does
        /// not check that it is a well-formed URI.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("callbackUri", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @callbackUri;

        public @registerCallback() { }

        public @registerCallback(string @callbackUri)
        {
            this.@callbackUri = @callbackUri;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="registerCallbackResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @registerCallbackResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAccessPoint", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAccessPoint
    {
        /// <summary>
        /// Same shape as getAccessPointStatus: a single unqualified accessPointId inside the
        /// wrapper, but the reply is empty.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("accessPointId", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @accessPointId;

        public @removeAccessPoint() { }

        public @removeAccessPoint(string @accessPointId)
        {
            this.@accessPointId = @accessPointId;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="removeAccessPointResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @removeAccessPointResponse
    {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="unRegisterCallback", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @unRegisterCallback
    {
        /// <summary>
        /// Carries the same single callbackUri member as registerCallback.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("callbackUri", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string @callbackUri;

        public @unRegisterCallback() { }

        public @unRegisterCallback(string @callbackUri)
        {
            this.@callbackUri = @callbackUri;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="unRegisterCallbackResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public partial class @unRegisterCallbackResponse
    {
    }

    /// <summary>
    /// The contract the WCF channel implements. ConfigurationName matters only when an endpoint is
    /// read from configuration, which the client's binding-and-address constructor does not do.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", ConfigurationName="AssaAbloyManagementInterface8.ManagementInterface")]
    public interface ManagementInterface
    {
        /// <summary>
        /// Each operation pairs its request and reply Actions with the router's. A SOAP fault whose
        /// detail is DoorServiceRouterException reaches the caller as
        /// FaultException&lt;DoorServiceRouterException&gt;; any other fault arrives as a plain
        /// FaultException.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/confirmAccessPointRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/confirmAccessPointResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/confirmAccessPoint/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        confirmAccessPointResponse confirmAccessPoint(confirmAccessPoint request);

        /// <summary>
        /// SupportFaults=true makes WCF read fault details with XmlSerializer as well, so the
        /// XmlType declared on DoorServiceRouterException governs how the detail is read.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getAccessPointStatusRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getAccessPointStatusResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getAccessPointStatus/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccessPointStatusResponse getAccessPointStatus(getAccessPointStatus request);

        /// <summary>
        /// Request and response carry no members, so the call sends an empty wrapper element, and
        /// only success or failure comes back.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getStatusRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getStatusResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getStatus/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getStatusResponse getStatus(getStatus request);

        /// <summary>
        /// The request is an empty wrapper; the full access point list comes back in a single
        /// response.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/listAllAccessPointsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/listAllAccessPointsResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/listAllAccessPoints/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        listAllAccessPointsResponse listAllAccessPoints(listAllAccessPoints request);

        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/registerCallbackRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/registerCallbackResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/registerCallback/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        registerCallbackResponse registerCallback(registerCallback request);

        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/removeAccessPointRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/removeAccessPointResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/removeAccessPoint/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        removeAccessPointResponse removeAccessPoint(removeAccessPoint request);

        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/unRegisterCallbackRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/unRegisterCallbackResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/unRegisterCallback/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        unRegisterCallbackResponse unRegisterCallback(unRegisterCallback request);

        /// <summary>
        /// Declared in the contract but not wrapped by ManagementInterfaceClient, so it can be
        /// reached only through the channel directly.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getSupportedCredentialFormatsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getSupportedCredentialFormatsResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/ManagementInterface/getSupportedCredentialFormats/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getSupportedCredentialFormatsResponse getSupportedCredentialFormats(getSupportedCredentialFormats request);
    }

    /// <summary>WCF client of the router's ManagementInterface (the operations the driver calls).</summary>
    public partial class ManagementInterfaceClient : System.ServiceModel.ClientBase<ManagementInterface>
    {
        /// <summary>
        /// Binding and address are given in code, so no configuration section is read. ClientBase
        /// opens the channel on the first call made through base.Channel.
        /// </summary>
        public ManagementInterfaceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress)
        {
        }

        /// <summary>
        /// Builds the request contract from the arguments and sends it synchronously. The empty
        /// reply is dropped, so the only failure signal is a thrown exception.
        /// </summary>
        public void @confirmAccessPoint(string @accessPointId, bool @confirmed)
        {
            base.Channel.@confirmAccessPoint(new @confirmAccessPoint(@accessPointId, @confirmed));
        }

        /// <summary>
        /// Returns the reply's return element, an accessPointStatus that wraps the access point's
        /// details.
        /// </summary>
        public accessPointStatus @getAccessPointStatus(string @accessPointId)
        {
            return base.Channel.@getAccessPointStatus(new @getAccessPointStatus(@accessPointId)).@return;
        }

        /// <summary>
        /// Returns nothing. A completed call or a thrown exception, such as a
        /// CommunicationException or TimeoutException from WCF when the router cannot be reached,
        /// is the whole result.
        /// </summary>
        public void @getStatus()
        {
            base.Channel.@getStatus(new @getStatus());
        }

        /// <summary>
        /// Sends an empty request and unwraps the return array from the reply, so callers get the
        /// AccessPoint array directly.
        /// </summary>
        public AccessPoint[] @listAllAccessPoints()
        {
            return base.Channel.@listAllAccessPoints(new @listAllAccessPoints()).@return;
        }

        /// <summary>
        /// Same pattern as confirmAccessPoint: one argument goes in, and the empty reply is
        /// discarded.
        /// </summary>
        public void @registerCallback(string @callbackUri)
        {
            base.Channel.@registerCallback(new @registerCallback(@callbackUri));
        }

        /// <summary>
        /// Sends the id in a removeAccessPoint request; only an exception reports failure.
        /// </summary>
        public void @removeAccessPoint(string @accessPointId)
        {
            base.Channel.@removeAccessPoint(new @removeAccessPoint(@accessPointId));
        }

        /// <summary>
        /// Mirrors registerCallback with the unRegisterCallback message and the same callbackUri
        /// argument.
        /// </summary>
        public void @unRegisterCallback(string @callbackUri)
        {
            base.Channel.@unRegisterCallback(new @unRegisterCallback(@callbackUri));
        }
    }
}
