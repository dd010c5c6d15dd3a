namespace AxisInterface.AxisIdPointServiceLegacy {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint", ConfigurationName="AxisIdPointServiceLegacy.AxisIdPointPort")]
    public interface AxisIdPointPort {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfigurationList", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        GetIdPointConfigurationListResponse GetIdPointConfigurationList(GetIdPointConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfiguration", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IdPointConfiguration")]
        GetIdPointConfigurationResponse GetIdPointConfiguration(GetIdPointConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdPointConfiguration", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetIdPointConfigurationResponse SetIdPointConfiguration(SetIdPointConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdPointConfiguration", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIdPointConfigurationResponse RemoveIdPointConfiguration(RemoveIdPointConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdPointConfigurationInfo", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ConfigurationInfo")]
        GetIdPointConfigurationInfoResponse GetIdPointConfigurationInfo(GetIdPointConfigurationInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetLastCredential", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IdData")]
        GetLastCredentialResponse GetLastCredential(GetLastCredentialRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdDataConfigurationList", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="NextStartReference")]
        GetIdDataConfigurationListResponse GetIdDataConfigurationList(GetIdDataConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetIdDataConfiguration", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IdDataConfiguration")]
        GetIdDataConfigurationResponse GetIdDataConfiguration(GetIdDataConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/SetIdDataConfiguration", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetIdDataConfigurationResponse SetIdDataConfiguration(SetIdDataConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/RemoveIdDataConfiguration", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveIdDataConfigurationResponse RemoveIdDataConfiguration(RemoveIdDataConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/IdPoint/GetFeedbackMessage", ReplyAction=
            "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Profile")]
        IdPointFeedback GetFeedbackMessage(string Token);
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    public enum IdDataEncoding {
        
        /// <remarks/>
        Other,
        
        /// <remarks/>
        BinLE2hex,
        
        /// <remarks/>
        BinBE2hex,
        
        /// <remarks/>
        Bin2Base64,
        
        /// <remarks/>
        Bin2String,
        
        /// <remarks/>
        BinLEBCD2String,
        
        /// <remarks/>
        BinBEBCD2String,
        
        /// <remarks/>
        BinLE2Int,
        
        /// <remarks/>
        BinBE2Int,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/idpoint/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    public enum IdPointFeedback {
        
        /// <remarks/>
        Other,
        
        /// <remarks/>
        Idle,
        
        /// <remarks/>
        DoorLocked,
        
        /// <remarks/>
        DoorUnlocked,
        
        /// <remarks/>
        DoorOpenTooLong,
        
        /// <remarks/>
        DoorPreAlarmWarning,
        
        /// <remarks/>
        RequirePIN,
        
        /// <remarks/>
        RequireCard,
        
        /// <remarks/>
        Processing,
        
        /// <remarks/>
        InvalidCredential,
        
        /// <remarks/>
        AccessGranted,
        
        /// <remarks/>
        AccessDenied,
        
        /// <remarks/>
        Ok,
        
        /// <remarks/>
        Fault,
        
        /// <remarks/>
        Warning,
        
        /// <remarks/>
        Alarm,
        
        /// <remarks/>
        Custom,
    }
}
