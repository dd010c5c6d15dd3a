namespace DalleMex.AxisDoorControlService
{
#if AIRWS_DOORCONTROL // the same contract in the airws namespace; Reference.DoorControlPortAndActionType.cs (vapix namespace) is the one built
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.airws.org/doorcontrol/service", ConfigurationName="AxisDoorControlService.AxisDoorControlPort")]
    public interface AxisDoorControlPort
    {
        // CODEGEN: Generating message contract since the wrapper name (GetDoorConfigurationListRequest) of message GetDoorConfigurationListRequest does not match the default value (GetDoorConfigurationList)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorConfigurationList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorConfigurationList" +
            "Response")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorConfigurationListReply")]
        GetDoorConfigurationListResponse GetDoorConfigurationList(GetDoorConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorConfigurationList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorConfigurationListResponse")]
        System.Threading.Tasks.Task<GetDoorConfigurationListResponse> GetDoorConfigurationListAsync(GetDoorConfigurationListRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorConfigurationRequest) of message GetDoorConfigurationRequest does not match the default value (GetDoorConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorConfigurationResp" +
            "onse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorConfigurationReply")]
        GetDoorConfigurationResponse GetDoorConfiguration(GetDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorConfigurationResponse")]
        System.Threading.Tasks.Task<GetDoorConfigurationResponse> GetDoorConfigurationAsync(GetDoorConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (SetDoorConfigurationRequest) of message SetDoorConfigurationRequest does not match the default value (SetDoorConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetDoorConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetDoorConfigurationR" +
            "esponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="SetDoorConfigurationReply")]
        SetDoorConfigurationResponse SetDoorConfiguration(SetDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetDoorConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetDoorConfigurationResponse")]
        System.Threading.Tasks.Task<SetDoorConfigurationResponse> SetDoorConfigurationAsync(SetDoorConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (RemoveDoorConfigurationRequest) of message RemoveDoorConfigurationRequest does not match the default value (RemoveDoorConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemoveDoorConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemoveDoorConfig" +
            "urationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RemoveDoorConfigurationReply")]
        RemoveDoorConfigurationResponse RemoveDoorConfiguration(RemoveDoorConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemoveDoorConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemoveDoorConfigurationResponse")]
        System.Threading.Tasks.Task<RemoveDoorConfigurationResponse> RemoveDoorConfigurationAsync(RemoveDoorConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorConfigurationInfoRequest) of message GetDoorConfigurationInfoRequest does not match the default value (GetDoorConfigurationInfo)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorConfigurationInfo", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorConfigurati" +
            "onInfoResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorConfigurationInfoReply")]
        GetDoorConfigurationInfoResponse GetDoorConfigurationInfo(GetDoorConfigurationInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorConfigurationInfo", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorConfigurationInfoResponse")]
        System.Threading.Tasks.Task<GetDoorConfigurationInfoResponse> GetDoorConfigurationInfoAsync(GetDoorConfigurationInfoRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (SetDoorScheduleConfigurationRequest) of message SetDoorScheduleConfigurationRequest does not match the default value (SetDoorScheduleConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetDoorScheduleConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetDoorSchedu" +
            "leConfigurationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="SetDoorScheduleConfigurationReply")]
        SetDoorScheduleConfigurationResponse SetDoorScheduleConfiguration(SetDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetDoorScheduleConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetDoorScheduleConfigurationResponse")]
        System.Threading.Tasks.Task<SetDoorScheduleConfigurationResponse> SetDoorScheduleConfigurationAsync(SetDoorScheduleConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorScheduleConfigurationListRequest) of message GetDoorScheduleConfigurationListRequest does not match the default value (GetDoorScheduleConfigurationList)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorScheduleConfigurationList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorSchedul" +
            "eConfigurationListResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorScheduleConfigurationListConfigurationReply")]
        GetDoorScheduleConfigurationListResponse GetDoorScheduleConfigurationList(GetDoorScheduleConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorScheduleConfigurationList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorScheduleConfigurationListResponse")]
        System.Threading.Tasks.Task<GetDoorScheduleConfigurationListResponse> GetDoorScheduleConfigurationListAsync(GetDoorScheduleConfigurationListRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorScheduleConfigurationRequest) of message GetDoorScheduleConfigurationRequest does not match the default value (GetDoorScheduleConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorScheduleConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorScheduleCo" +
            "nfigurationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorScheduleConfigurationReply")]
        GetDoorScheduleConfigurationResponse GetDoorScheduleConfiguration(GetDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorScheduleConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorScheduleConfigurationResponse")]
        System.Threading.Tasks.Task<GetDoorScheduleConfigurationResponse> GetDoorScheduleConfigurationAsync(GetDoorScheduleConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (RemoveDoorScheduleConfigurationRequest) of message RemoveDoorScheduleConfigurationRequest does not match the default value (RemoveDoorScheduleConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemoveDoorScheduleConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemoveDoor" +
            "ScheduleConfigurationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RemoveDoorScheduleConfigurationReply")]
        RemoveDoorScheduleConfigurationResponse RemoveDoorScheduleConfiguration(RemoveDoorScheduleConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemoveDoorScheduleConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemoveDoorScheduleConfigurationResponse")]
        System.Threading.Tasks.Task<RemoveDoorScheduleConfigurationResponse> RemoveDoorScheduleConfigurationAsync(RemoveDoorScheduleConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (AccessDoorWithoutUnlockRequest) of message AccessDoorWithoutUnlockRequest does not match the default value (AccessDoorWithoutUnlock)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/AccessDoorWithoutUnlock", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/AccessDoorWithoutUn" +
            "lockResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="AccessDoorWithoutUnlockReply")]
        AccessDoorWithoutUnlockResponse AccessDoorWithoutUnlock(AccessDoorWithoutUnlockRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/AccessDoorWithoutUnlock", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/AccessDoorWithoutUnlockResponse")]
        System.Threading.Tasks.Task<AccessDoorWithoutUnlockResponse> AccessDoorWithoutUnlockAsync(AccessDoorWithoutUnlockRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (SetDoorRequest) of message SetDoorRequest does not match the default value (SetDoor)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetDoorResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="SetDoorReply")]
        SetDoorResponse SetDoor(SetDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetDoorResponse")]
        System.Threading.Tasks.Task<SetDoorResponse> SetDoorAsync(SetDoorRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorListRequest) of message GetDoorListRequest does not match the default value (GetDoorList)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorListResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorListReply")]
        GetDoorListResponse GetDoorList(GetDoorListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorListResponse")]
        System.Threading.Tasks.Task<GetDoorListResponse> GetDoorListAsync(GetDoorListRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorRequest) of message GetDoorRequest does not match the default value (GetDoor)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorReply")]
        GetDoorResponse GetDoor(GetDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorResponse")]
        System.Threading.Tasks.Task<GetDoorResponse> GetDoorAsync(GetDoorRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (RemoveDoorRequest) of message RemoveDoorRequest does not match the default value (RemoveDoor)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemoveDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemoveDoorResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RemoveDoorReply")]
        RemoveDoorResponse RemoveDoor(RemoveDoorRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemoveDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemoveDoorResponse")]
        System.Threading.Tasks.Task<RemoveDoorResponse> RemoveDoorAsync(RemoveDoorRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetDoorPriorityStateRequest) of message GetDoorPriorityStateRequest does not match the default value (GetDoorPriorityState)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorPriorityState", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorPriorityStat" +
            "eResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetDoorPriorityStateReply")]
        GetDoorPriorityStateResponse GetDoorPriorityState(GetDoorPriorityStateRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetDoorPriorityState", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetDoorPriorityStateResponse")]
        System.Threading.Tasks.Task<GetDoorPriorityStateResponse> GetDoorPriorityStateAsync(GetDoorPriorityStateRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (SetPriorityConfigurationRequest) of message SetPriorityConfigurationRequest does not match the default value (SetPriorityConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetPriorityConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetPriorityCon" +
            "figurationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="SetPriorityConfigurationReply")]
        SetPriorityConfigurationResponse SetPriorityConfiguration(SetPriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/SetPriorityConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/SetPriorityConfigurationResponse")]
        System.Threading.Tasks.Task<SetPriorityConfigurationResponse> SetPriorityConfigurationAsync(SetPriorityConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetPriorityConfigurationListRequest) of message GetPriorityConfigurationListRequest does not match the default value (GetPriorityConfigurationList)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetPriorityConfigurationList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetPriorityConf" +
            "igurationListResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetPriorityConfigurationListReply")]
        GetPriorityConfigurationListResponse GetPriorityConfigurationList(GetPriorityConfigurationListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetPriorityConfigurationList", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetPriorityConfigurationListResponse")]
        System.Threading.Tasks.Task<GetPriorityConfigurationListResponse> GetPriorityConfigurationListAsync(GetPriorityConfigurationListRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (GetPriorityConfigurationRequest) of message GetPriorityConfigurationRequest does not match the default value (GetPriorityConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetPriorityConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetPriorityConf" +
            "igurationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="GetPriorityConfigurationReply")]
        GetPriorityConfigurationResponse GetPriorityConfiguration(GetPriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/GetPriorityConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/GetPriorityConfigurationResponse")]
        System.Threading.Tasks.Task<GetPriorityConfigurationResponse> GetPriorityConfigurationAsync(GetPriorityConfigurationRequest request);
        
        // CODEGEN: Generating message contract since the wrapper name (RemovePriorityConfigurationRequest) of message RemovePriorityConfigurationRequest does not match the default value (RemovePriorityConfiguration)
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemovePriorityConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemovePrior" +
            "ityConfigurationResponse")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RemovePriorityConfigurationReply")]
        RemovePriorityConfigurationResponse RemovePriorityConfiguration(RemovePriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/RemovePriorityConfiguration", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/RemovePriorityConfigurationResponse")]
        System.Threading.Tasks.Task<RemovePriorityConfigurationResponse> RemovePriorityConfigurationAsync(RemovePriorityConfigurationRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/ReleaseDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/ReleaseDoorResponse")]
        void ReleaseDoor(string Token, string PriorityLevel, ReleaseDoorExtension Extension);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.airws.org/doorcontrol/service/ReleaseDoor", ReplyAction="http://www.airws.org/doorcontrol/service/AxisDoorControlPort/ReleaseDoorResponse")]
        System.Threading.Tasks.Task ReleaseDoorAsync(string Token, string PriorityLevel, ReleaseDoorExtension Extension);
    }
#endif

    public interface AxisDoorControlPortChannel : AxisDoorControlPort, System.ServiceModel.IClientChannel
    {
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class AxisDoorControlPortClient : System.ServiceModel.ClientBase<AxisDoorControlPort>, AxisDoorControlPort
    {
        
        public AxisDoorControlPortClient()
        {
        }
        
        public AxisDoorControlPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }
        
        public AxisDoorControlPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public AxisDoorControlPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public AxisDoorControlPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorConfigurationListResponse AxisDoorControlPort.GetDoorConfigurationList(GetDoorConfigurationListRequest request)
        {
            return base.Channel.GetDoorConfigurationList(request);
        }
        
        public string GetDoorConfigurationList(System.Nullable<int> Limit, string StartReference, out DoorConfiguration[] DoorConfiguration)
        {
            GetDoorConfigurationListRequest inValue = new GetDoorConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetDoorConfigurationListResponse retVal = ((AxisDoorControlPort)(this)).GetDoorConfigurationList(inValue);
            DoorConfiguration = retVal.DoorConfiguration;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<GetDoorConfigurationListResponse> GetDoorConfigurationListAsync(GetDoorConfigurationListRequest request)
        {
            return base.Channel.GetDoorConfigurationListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorConfigurationResponse AxisDoorControlPort.GetDoorConfiguration(GetDoorConfigurationRequest request)
        {
            return base.Channel.GetDoorConfiguration(request);
        }
        
        public DoorConfiguration[] GetDoorConfiguration(string[] Token)
        {
            GetDoorConfigurationRequest inValue = new GetDoorConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorConfiguration(inValue).DoorConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetDoorConfigurationResponse> AxisDoorControlPort.GetDoorConfigurationAsync(GetDoorConfigurationRequest request)
        {
            return base.Channel.GetDoorConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetDoorConfigurationResponse> GetDoorConfigurationAsync(string[] Token)
        {
            GetDoorConfigurationRequest inValue = new GetDoorConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetDoorConfigurationResponse AxisDoorControlPort.SetDoorConfiguration(SetDoorConfigurationRequest request)
        {
            return base.Channel.SetDoorConfiguration(request);
        }
        
        public string[] SetDoorConfiguration(DoorConfiguration[] DoorConfiguration)
        {
            SetDoorConfigurationRequest inValue = new SetDoorConfigurationRequest();
            inValue.DoorConfiguration = DoorConfiguration;
            return ((AxisDoorControlPort)(this)).SetDoorConfiguration(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<SetDoorConfigurationResponse> AxisDoorControlPort.SetDoorConfigurationAsync(SetDoorConfigurationRequest request)
        {
            return base.Channel.SetDoorConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<SetDoorConfigurationResponse> SetDoorConfigurationAsync(DoorConfiguration[] DoorConfiguration)
        {
            SetDoorConfigurationRequest inValue = new SetDoorConfigurationRequest();
            inValue.DoorConfiguration = DoorConfiguration;
            return ((AxisDoorControlPort)(this)).SetDoorConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveDoorConfigurationResponse AxisDoorControlPort.RemoveDoorConfiguration(RemoveDoorConfigurationRequest request)
        {
            return base.Channel.RemoveDoorConfiguration(request);
        }
        
        public void RemoveDoorConfiguration(string[] Token)
        {
            RemoveDoorConfigurationRequest inValue = new RemoveDoorConfigurationRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemoveDoorConfiguration(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<RemoveDoorConfigurationResponse> AxisDoorControlPort.RemoveDoorConfigurationAsync(RemoveDoorConfigurationRequest request)
        {
            return base.Channel.RemoveDoorConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<RemoveDoorConfigurationResponse> RemoveDoorConfigurationAsync(string[] Token)
        {
            RemoveDoorConfigurationRequest inValue = new RemoveDoorConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).RemoveDoorConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorConfigurationInfoResponse AxisDoorControlPort.GetDoorConfigurationInfo(GetDoorConfigurationInfoRequest request)
        {
            return base.Channel.GetDoorConfigurationInfo(request);
        }
        
        public ConfigurationInfo[] GetDoorConfigurationInfo(string Token)
        {
            GetDoorConfigurationInfoRequest inValue = new GetDoorConfigurationInfoRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorConfigurationInfo(inValue).ConfigurationInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetDoorConfigurationInfoResponse> AxisDoorControlPort.GetDoorConfigurationInfoAsync(GetDoorConfigurationInfoRequest request)
        {
            return base.Channel.GetDoorConfigurationInfoAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetDoorConfigurationInfoResponse> GetDoorConfigurationInfoAsync(string Token)
        {
            GetDoorConfigurationInfoRequest inValue = new GetDoorConfigurationInfoRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorConfigurationInfoAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetDoorScheduleConfigurationResponse AxisDoorControlPort.SetDoorScheduleConfiguration(SetDoorScheduleConfigurationRequest request)
        {
            return base.Channel.SetDoorScheduleConfiguration(request);
        }
        
        public string[] SetDoorScheduleConfiguration(DoorScheduleConfiguration[] DoorScheduleConfiguration)
        {
            SetDoorScheduleConfigurationRequest inValue = new SetDoorScheduleConfigurationRequest();
            inValue.DoorScheduleConfiguration = DoorScheduleConfiguration;
            return ((AxisDoorControlPort)(this)).SetDoorScheduleConfiguration(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<SetDoorScheduleConfigurationResponse> AxisDoorControlPort.SetDoorScheduleConfigurationAsync(SetDoorScheduleConfigurationRequest request)
        {
            return base.Channel.SetDoorScheduleConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<SetDoorScheduleConfigurationResponse> SetDoorScheduleConfigurationAsync(DoorScheduleConfiguration[] DoorScheduleConfiguration)
        {
            SetDoorScheduleConfigurationRequest inValue = new SetDoorScheduleConfigurationRequest();
            inValue.DoorScheduleConfiguration = DoorScheduleConfiguration;
            return ((AxisDoorControlPort)(this)).SetDoorScheduleConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorScheduleConfigurationListResponse AxisDoorControlPort.GetDoorScheduleConfigurationList(GetDoorScheduleConfigurationListRequest request)
        {
            return base.Channel.GetDoorScheduleConfigurationList(request);
        }
        
        public string GetDoorScheduleConfigurationList(System.Nullable<int> Limit, string StartReference, out DoorScheduleConfiguration[] DoorScheduleConfiguration)
        {
            GetDoorScheduleConfigurationListRequest inValue = new GetDoorScheduleConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetDoorScheduleConfigurationListResponse retVal = ((AxisDoorControlPort)(this)).GetDoorScheduleConfigurationList(inValue);
            DoorScheduleConfiguration = retVal.DoorScheduleConfiguration;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<GetDoorScheduleConfigurationListResponse> GetDoorScheduleConfigurationListAsync(GetDoorScheduleConfigurationListRequest request)
        {
            return base.Channel.GetDoorScheduleConfigurationListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorScheduleConfigurationResponse AxisDoorControlPort.GetDoorScheduleConfiguration(GetDoorScheduleConfigurationRequest request)
        {
            return base.Channel.GetDoorScheduleConfiguration(request);
        }
        
        public DoorScheduleConfiguration[] GetDoorScheduleConfiguration(string[] Token)
        {
            GetDoorScheduleConfigurationRequest inValue = new GetDoorScheduleConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorScheduleConfiguration(inValue).DoorScheduleConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetDoorScheduleConfigurationResponse> AxisDoorControlPort.GetDoorScheduleConfigurationAsync(GetDoorScheduleConfigurationRequest request)
        {
            return base.Channel.GetDoorScheduleConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetDoorScheduleConfigurationResponse> GetDoorScheduleConfigurationAsync(string[] Token)
        {
            GetDoorScheduleConfigurationRequest inValue = new GetDoorScheduleConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorScheduleConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveDoorScheduleConfigurationResponse AxisDoorControlPort.RemoveDoorScheduleConfiguration(RemoveDoorScheduleConfigurationRequest request)
        {
            return base.Channel.RemoveDoorScheduleConfiguration(request);
        }
        
        public void RemoveDoorScheduleConfiguration(string[] Token)
        {
            RemoveDoorScheduleConfigurationRequest inValue = new RemoveDoorScheduleConfigurationRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemoveDoorScheduleConfiguration(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<RemoveDoorScheduleConfigurationResponse> AxisDoorControlPort.RemoveDoorScheduleConfigurationAsync(RemoveDoorScheduleConfigurationRequest request)
        {
            return base.Channel.RemoveDoorScheduleConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<RemoveDoorScheduleConfigurationResponse> RemoveDoorScheduleConfigurationAsync(string[] Token)
        {
            RemoveDoorScheduleConfigurationRequest inValue = new RemoveDoorScheduleConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).RemoveDoorScheduleConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AccessDoorWithoutUnlockResponse AxisDoorControlPort.AccessDoorWithoutUnlock(AccessDoorWithoutUnlockRequest request)
        {
            return base.Channel.AccessDoorWithoutUnlock(request);
        }
        
        public void AccessDoorWithoutUnlock(string Token, bool UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, AccessDoorWithoutUnlockExtension Extension)
        {
            AccessDoorWithoutUnlockRequest inValue = new AccessDoorWithoutUnlockRequest();
            inValue.Token = Token;
            inValue.UseExtendedTime = UseExtendedTime;
            inValue.AccessTime = AccessTime;
            inValue.OpenTooLongTime = OpenTooLongTime;
            inValue.PreAlarmTime = PreAlarmTime;
            inValue.Extension = Extension;
            ((AxisDoorControlPort)(this)).AccessDoorWithoutUnlock(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<AccessDoorWithoutUnlockResponse> AxisDoorControlPort.AccessDoorWithoutUnlockAsync(AccessDoorWithoutUnlockRequest request)
        {
            return base.Channel.AccessDoorWithoutUnlockAsync(request);
        }
        
        public System.Threading.Tasks.Task<AccessDoorWithoutUnlockResponse> AccessDoorWithoutUnlockAsync(string Token, bool UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, AccessDoorWithoutUnlockExtension Extension)
        {
            AccessDoorWithoutUnlockRequest inValue = new AccessDoorWithoutUnlockRequest();
            inValue.Token = Token;
            inValue.UseExtendedTime = UseExtendedTime;
            inValue.AccessTime = AccessTime;
            inValue.OpenTooLongTime = OpenTooLongTime;
            inValue.PreAlarmTime = PreAlarmTime;
            inValue.Extension = Extension;
            return ((AxisDoorControlPort)(this)).AccessDoorWithoutUnlockAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetDoorResponse AxisDoorControlPort.SetDoor(SetDoorRequest request)
        {
            return base.Channel.SetDoor(request);
        }
        
        public string[] SetDoor(Door[] Door)
        {
            SetDoorRequest inValue = new SetDoorRequest();
            inValue.Door = Door;
            return ((AxisDoorControlPort)(this)).SetDoor(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<SetDoorResponse> AxisDoorControlPort.SetDoorAsync(SetDoorRequest request)
        {
            return base.Channel.SetDoorAsync(request);
        }
        
        public System.Threading.Tasks.Task<SetDoorResponse> SetDoorAsync(Door[] Door)
        {
            SetDoorRequest inValue = new SetDoorRequest();
            inValue.Door = Door;
            return ((AxisDoorControlPort)(this)).SetDoorAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorListResponse AxisDoorControlPort.GetDoorList(GetDoorListRequest request)
        {
            return base.Channel.GetDoorList(request);
        }
        
        public string GetDoorList(System.Nullable<int> Limit, string StartReference, out Door[] Door)
        {
            GetDoorListRequest inValue = new GetDoorListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetDoorListResponse retVal = ((AxisDoorControlPort)(this)).GetDoorList(inValue);
            Door = retVal.Door;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<GetDoorListResponse> GetDoorListAsync(GetDoorListRequest request)
        {
            return base.Channel.GetDoorListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorResponse AxisDoorControlPort.GetDoor(GetDoorRequest request)
        {
            return base.Channel.GetDoor(request);
        }
        
        public Door[] GetDoor(string[] Token)
        {
            GetDoorRequest inValue = new GetDoorRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoor(inValue).Door;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetDoorResponse> AxisDoorControlPort.GetDoorAsync(GetDoorRequest request)
        {
            return base.Channel.GetDoorAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetDoorResponse> GetDoorAsync(string[] Token)
        {
            GetDoorRequest inValue = new GetDoorRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveDoorResponse AxisDoorControlPort.RemoveDoor(RemoveDoorRequest request)
        {
            return base.Channel.RemoveDoor(request);
        }
        
        public void RemoveDoor(string[] Token)
        {
            RemoveDoorRequest inValue = new RemoveDoorRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemoveDoor(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<RemoveDoorResponse> AxisDoorControlPort.RemoveDoorAsync(RemoveDoorRequest request)
        {
            return base.Channel.RemoveDoorAsync(request);
        }
        
        public System.Threading.Tasks.Task<RemoveDoorResponse> RemoveDoorAsync(string[] Token)
        {
            RemoveDoorRequest inValue = new RemoveDoorRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).RemoveDoorAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorPriorityStateResponse AxisDoorControlPort.GetDoorPriorityState(GetDoorPriorityStateRequest request)
        {
            return base.Channel.GetDoorPriorityState(request);
        }
        
        public DoorPriorityAction[] GetDoorPriorityState(string Token)
        {
            GetDoorPriorityStateRequest inValue = new GetDoorPriorityStateRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorPriorityState(inValue).DoorPriorityAction;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetDoorPriorityStateResponse> AxisDoorControlPort.GetDoorPriorityStateAsync(GetDoorPriorityStateRequest request)
        {
            return base.Channel.GetDoorPriorityStateAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetDoorPriorityStateResponse> GetDoorPriorityStateAsync(string Token)
        {
            GetDoorPriorityStateRequest inValue = new GetDoorPriorityStateRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetDoorPriorityStateAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetPriorityConfigurationResponse AxisDoorControlPort.SetPriorityConfiguration(SetPriorityConfigurationRequest request)
        {
            return base.Channel.SetPriorityConfiguration(request);
        }
        
        public string[] SetPriorityConfiguration(PriorityConfiguration[] PriorityConfiguration)
        {
            SetPriorityConfigurationRequest inValue = new SetPriorityConfigurationRequest();
            inValue.PriorityConfiguration = PriorityConfiguration;
            return ((AxisDoorControlPort)(this)).SetPriorityConfiguration(inValue).Token;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<SetPriorityConfigurationResponse> AxisDoorControlPort.SetPriorityConfigurationAsync(SetPriorityConfigurationRequest request)
        {
            return base.Channel.SetPriorityConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<SetPriorityConfigurationResponse> SetPriorityConfigurationAsync(PriorityConfiguration[] PriorityConfiguration)
        {
            SetPriorityConfigurationRequest inValue = new SetPriorityConfigurationRequest();
            inValue.PriorityConfiguration = PriorityConfiguration;
            return ((AxisDoorControlPort)(this)).SetPriorityConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetPriorityConfigurationListResponse AxisDoorControlPort.GetPriorityConfigurationList(GetPriorityConfigurationListRequest request)
        {
            return base.Channel.GetPriorityConfigurationList(request);
        }
        
        public string GetPriorityConfigurationList(int Limit, string StartReference, out PriorityConfiguration[] PriorityConfiguration)
        {
            GetPriorityConfigurationListRequest inValue = new GetPriorityConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetPriorityConfigurationListResponse retVal = ((AxisDoorControlPort)(this)).GetPriorityConfigurationList(inValue);
            PriorityConfiguration = retVal.PriorityConfiguration;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<GetPriorityConfigurationListResponse> GetPriorityConfigurationListAsync(GetPriorityConfigurationListRequest request)
        {
            return base.Channel.GetPriorityConfigurationListAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetPriorityConfigurationResponse AxisDoorControlPort.GetPriorityConfiguration(GetPriorityConfigurationRequest request)
        {
            return base.Channel.GetPriorityConfiguration(request);
        }
        
        public PriorityConfiguration[] GetPriorityConfiguration(string[] Token)
        {
            GetPriorityConfigurationRequest inValue = new GetPriorityConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetPriorityConfiguration(inValue).PriorityConfiguration;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetPriorityConfigurationResponse> AxisDoorControlPort.GetPriorityConfigurationAsync(GetPriorityConfigurationRequest request)
        {
            return base.Channel.GetPriorityConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetPriorityConfigurationResponse> GetPriorityConfigurationAsync(string[] Token)
        {
            GetPriorityConfigurationRequest inValue = new GetPriorityConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).GetPriorityConfigurationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemovePriorityConfigurationResponse AxisDoorControlPort.RemovePriorityConfiguration(RemovePriorityConfigurationRequest request)
        {
            return base.Channel.RemovePriorityConfiguration(request);
        }
        
        public void RemovePriorityConfiguration(string[] Token)
        {
            RemovePriorityConfigurationRequest inValue = new RemovePriorityConfigurationRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemovePriorityConfiguration(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<RemovePriorityConfigurationResponse> AxisDoorControlPort.RemovePriorityConfigurationAsync(RemovePriorityConfigurationRequest request)
        {
            return base.Channel.RemovePriorityConfigurationAsync(request);
        }
        
        public System.Threading.Tasks.Task<RemovePriorityConfigurationResponse> RemovePriorityConfigurationAsync(string[] Token)
        {
            RemovePriorityConfigurationRequest inValue = new RemovePriorityConfigurationRequest();
            inValue.Token = Token;
            return ((AxisDoorControlPort)(this)).RemovePriorityConfigurationAsync(inValue);
        }
        
        public void ReleaseDoor(string Token, string PriorityLevel, ReleaseDoorExtension Extension)
        {
            base.Channel.ReleaseDoor(Token, PriorityLevel, Extension);
        }
        
        public System.Threading.Tasks.Task ReleaseDoorAsync(string Token, string PriorityLevel, ReleaseDoorExtension Extension)
        {
            return base.Channel.ReleaseDoorAsync(Token, PriorityLevel, Extension);
        }
    }
}
