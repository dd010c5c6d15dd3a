namespace AxisInterface.ConnectionService {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/connection", ConfigurationName="ConnectionService.ConnectionPort")]
    public interface ConnectionPort {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/connection/GetPeerList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Self")]
        GetPeerListResponse GetPeerList(GetPeerListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/connection/AddPeers", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        AddPeersResponse AddPeers(AddPeersRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/connection/RemovePeers", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemovePeersResponse RemovePeers(RemovePeersRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/connection/SetStandAloneMode", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        void SetStandAloneMode(bool StandAlone);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/connection/GetStandAloneMode", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="StandAlone")]
        bool GetStandAloneMode();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/connection/LeaveNetwork", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        void LeaveNetwork();
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/connection")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum PeerConnectionState {
        
        /// <remarks/>
        Disconnected,
        
        /// <remarks/>
        PairingFailed,
        
        /// <remarks/>
        Connected,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/connection")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum PeerTrustState {
        
        /// <remarks/>
        NotInPeerNetwork,
        
        /// <remarks/>
        AddingToPeerNetwork,
        
        /// <remarks/>
        InitialSyncWithPeerNetwork,
        
        /// <remarks/>
        InPeerNetwork,
        
        /// <remarks/>
        RemovingFromPeerNetwork,
    }
}
