#pragma warning disable 1591

namespace DalleMex.AxisDoorControlService {
    using System.Xml.Serialization;
    using System;
    using System.Xml;
    using System.ServiceModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", ConfigurationName="AxisDoorControlService.AxisDoorControlPort")]
    public interface AxisDoorControlPort {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetDoorConfigurationListResponse GetDoorConfigurationList(GetDoorConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfigurationList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorConfigurationListResponse> GetDoorConfigurationListAsync(GetDoorConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="DoorConfiguration")]
        GetDoorConfigurationResponse GetDoorConfiguration(GetDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorConfigurationResponse> GetDoorConfigurationAsync(GetDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoorConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetDoorConfigurationResponse SetDoorConfiguration(SetDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoorConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<SetDoorConfigurationResponse> SetDoorConfigurationAsync(SetDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoorConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveDoorConfigurationResponse RemoveDoorConfiguration(RemoveDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoorConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveDoorConfigurationResponse> RemoveDoorConfigurationAsync(RemoveDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfigurationInfo", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ConfigurationInfo")]
        GetDoorConfigurationInfoResponse GetDoorConfigurationInfo(GetDoorConfigurationInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorConfigurationInfo", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorConfigurationInfoResponse> GetDoorConfigurationInfoAsync(GetDoorConfigurationInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoorScheduleConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetDoorScheduleConfigurationResponse SetDoorScheduleConfiguration(SetDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoorScheduleConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<SetDoorScheduleConfigurationResponse> SetDoorScheduleConfigurationAsync(SetDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorScheduleConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetDoorScheduleConfigurationListResponse GetDoorScheduleConfigurationList(GetDoorScheduleConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorScheduleConfigurationList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorScheduleConfigurationListResponse> GetDoorScheduleConfigurationListAsync(GetDoorScheduleConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorScheduleConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="DoorScheduleConfiguration")]
        GetDoorScheduleConfigurationResponse GetDoorScheduleConfiguration(GetDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorScheduleConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorScheduleConfigurationResponse> GetDoorScheduleConfigurationAsync(GetDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoorScheduleConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveDoorScheduleConfigurationResponse RemoveDoorScheduleConfiguration(RemoveDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoorScheduleConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveDoorScheduleConfigurationResponse> RemoveDoorScheduleConfigurationAsync(RemoveDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/AccessDoorWithoutUnlock", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        AccessDoorWithoutUnlockResponse AccessDoorWithoutUnlock(AccessDoorWithoutUnlockRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/AccessDoorWithoutUnlock", ReplyAction="*")]
        System.Threading.Tasks.Task<AccessDoorWithoutUnlockResponse> AccessDoorWithoutUnlockAsync(AccessDoorWithoutUnlockRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetDoorResponse SetDoor(SetDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetDoor", ReplyAction="*")]
        System.Threading.Tasks.Task<SetDoorResponse> SetDoorAsync(SetDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetDoorListResponse GetDoorList(GetDoorListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorListResponse> GetDoorListAsync(GetDoorListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Door")]
        GetDoorResponse GetDoor(GetDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoor", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorResponse> GetDoorAsync(GetDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemoveDoorResponse RemoveDoor(RemoveDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemoveDoor", ReplyAction="*")]
        System.Threading.Tasks.Task<RemoveDoorResponse> RemoveDoorAsync(RemoveDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorPriorityState", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="DoorPriorityAction")]
        GetDoorPriorityStateResponse GetDoorPriorityState(GetDoorPriorityStateRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetDoorPriorityState", ReplyAction="*")]
        System.Threading.Tasks.Task<GetDoorPriorityStateResponse> GetDoorPriorityStateAsync(GetDoorPriorityStateRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetPriorityConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="Token")]
        SetPriorityConfigurationResponse SetPriorityConfiguration(SetPriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/SetPriorityConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<SetPriorityConfigurationResponse> SetPriorityConfigurationAsync(SetPriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetPriorityConfigurationList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        GetPriorityConfigurationListResponse GetPriorityConfigurationList(GetPriorityConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetPriorityConfigurationList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetPriorityConfigurationListResponse> GetPriorityConfigurationListAsync(GetPriorityConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetPriorityConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="PriorityConfiguration")]
        GetPriorityConfigurationResponse GetPriorityConfiguration(GetPriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/GetPriorityConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<GetPriorityConfigurationResponse> GetPriorityConfigurationAsync(GetPriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemovePriorityConfiguration", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        RemovePriorityConfigurationResponse RemovePriorityConfiguration(RemovePriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/RemovePriorityConfiguration", ReplyAction="*")]
        System.Threading.Tasks.Task<RemovePriorityConfigurationResponse> RemovePriorityConfigurationAsync(RemovePriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/ReleaseDoor", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(DataEntity))]
        void ReleaseDoor(string Token, string PriorityLevel, ReleaseDoorExtension Extension);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/DoorControl/ReleaseDoor", ReplyAction="*")]
        System.Threading.Tasks.Task ReleaseDoorAsync(string Token, string PriorityLevel, ReleaseDoorExtension Extension);
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl")]
    public enum DoorActionType {
        
        /// <remarks/>
        NoAction,
        
        /// <remarks/>
        Release,
        
        /// <remarks/>
        LockDownRelease,
        
        /// <remarks/>
        LockOpenRelease,
        
        /// <remarks/>
        Lock,
        
        /// <remarks/>
        Unlock,
        
        /// <remarks/>
        Access,
        
        /// <remarks/>
        Block,
        
        /// <remarks/>
        LockDown,
        
        /// <remarks/>
        LockOpen,
        
        /// <remarks/>
        DoubleLock,
    }
}

#pragma warning restore 1591
