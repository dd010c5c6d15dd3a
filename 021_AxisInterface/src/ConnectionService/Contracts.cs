// Service contract and message contracts of the ConnectionService proxy that its client uses (rebuilt from the client).
namespace AxisInterface.ConnectionService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPeerList", WrapperNamespace="http://www.axis.com/vapix/ws/connection", IsWrapped=true)]
    public partial class GetPeerListRequest {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPeerListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/connection", IsWrapped=true)]
    public partial class GetPeerListResponse {
        /// <summary>
        /// Order=0 puts Self, a single Peer object in an element named Self, ahead of the list; the
        /// serializer expects it first in the GetPeerListResponse wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/connection", Order=0)]
        public Peer Self;
        /// <summary>
        /// Each following Peer element in the wrapper is collected into this array;
        /// XmlElementAttribute keeps the items as flat siblings named Peer, with no container
        /// element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/connection", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("Peer")]
        public Peer[] Peer;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AddPeers", WrapperNamespace="http://www.axis.com/vapix/ws/connection", IsWrapped=true)]
    public partial class AddPeersRequest {
        /// <summary>
        /// The element name is Peer even though the items are PeerInfo objects; the
        /// XmlElementAttribute name, not the type name, decides what appears on the wire.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/connection", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Peer")]
        public PeerInfo[] Peer;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="AddPeersResponse", WrapperNamespace="http://www.axis.com/vapix/ws/connection", IsWrapped=true)]
    public partial class AddPeersResponse {
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemovePeers", WrapperNamespace="http://www.axis.com/vapix/ws/connection", IsWrapped=true)]
    public partial class RemovePeersRequest {
        /// <summary>
        /// Same layout as AddPeersRequest, with PeerInfo items written as repeated Peer elements;
        /// RemovePeersResponse carries nothing back.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/connection", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute("Peer")]
        public PeerInfo[] Peer;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="RemovePeersResponse", WrapperNamespace="http://www.axis.com/vapix/ws/connection", IsWrapped=true)]
    public partial class RemovePeersResponse {
    }
}
