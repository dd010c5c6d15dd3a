#pragma warning disable 1591

namespace AxisInterface.AxisDoorControlService {
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationList", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public class GetPriorityConfigurationListRequest {
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        public int Limit;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)]
        public string StartReference;
        
        public GetPriorityConfigurationListRequest() {
        }
        
        public GetPriorityConfigurationListRequest(int Limit, string StartReference) {
            this.Limit = Limit;
            this.StartReference = StartReference;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationListResponse", WrapperNamespace="http://www.axis.com/vapix/ws/DoorControl", IsWrapped=true)]
    public class GetPriorityConfigurationListResponse {
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=0)]
        public string NextStartReference;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/DoorControl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")]
        public PriorityConfiguration[] PriorityConfiguration;
        
        public GetPriorityConfigurationListResponse() {
        }
        
        public GetPriorityConfigurationListResponse(string NextStartReference, PriorityConfiguration[] PriorityConfiguration) {
            this.NextStartReference = NextStartReference;
            this.PriorityConfiguration = PriorityConfiguration;
        }
    }
#pragma warning restore 1591
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class AxisDoorControlPortClient : System.ServiceModel.ClientBase<AxisDoorControlPort>, AxisDoorControlPort {
        /// <remarks/>
        public AxisDoorControlPortClient() {
        }
        
        /// <remarks/>
        public AxisDoorControlPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        /// <remarks/>
        public AxisDoorControlPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public AxisDoorControlPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        /// <remarks/>
        public AxisDoorControlPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorConfigurationListResponse AxisDoorControlPort.GetDoorConfigurationList(GetDoorConfigurationListRequest request) {
            return base.Channel.GetDoorConfigurationList(request);
        }
        
        /// <remarks/>
        public string GetDoorConfigurationList(System.Nullable<int> Limit, string StartReference, out DoorConfiguration[] DoorConfiguration) {
            GetDoorConfigurationListRequest inValue = new GetDoorConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetDoorConfigurationListResponse retVal = ((AxisDoorControlPort)(this)).GetDoorConfigurationList(inValue);
            DoorConfiguration = retVal.DoorConfiguration;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorConfigurationResponse AxisDoorControlPort.GetDoorConfiguration(GetDoorConfigurationRequest request) {
            return base.Channel.GetDoorConfiguration(request);
        }
        
        /// <remarks/>
        public DoorConfiguration[] GetDoorConfiguration(string[] Token) {
            GetDoorConfigurationRequest inValue = new GetDoorConfigurationRequest();
            inValue.Token = Token;
            GetDoorConfigurationResponse retVal = ((AxisDoorControlPort)(this)).GetDoorConfiguration(inValue);
            return retVal.DoorConfiguration;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetDoorConfigurationResponse AxisDoorControlPort.SetDoorConfiguration(SetDoorConfigurationRequest request) {
            return base.Channel.SetDoorConfiguration(request);
        }
        
        /// <remarks/>
        public string[] SetDoorConfiguration(DoorConfiguration[] DoorConfiguration) {
            SetDoorConfigurationRequest inValue = new SetDoorConfigurationRequest();
            inValue.DoorConfiguration = DoorConfiguration;
            SetDoorConfigurationResponse retVal = ((AxisDoorControlPort)(this)).SetDoorConfiguration(inValue);
            return retVal.Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveDoorConfigurationResponse AxisDoorControlPort.RemoveDoorConfiguration(RemoveDoorConfigurationRequest request) {
            return base.Channel.RemoveDoorConfiguration(request);
        }
        
        /// <remarks/>
        public void RemoveDoorConfiguration(string[] Token) {
            RemoveDoorConfigurationRequest inValue = new RemoveDoorConfigurationRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemoveDoorConfiguration(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorConfigurationInfoResponse AxisDoorControlPort.GetDoorConfigurationInfo(GetDoorConfigurationInfoRequest request) {
            return base.Channel.GetDoorConfigurationInfo(request);
        }
        
        /// <remarks/>
        public ConfigurationInfo[] GetDoorConfigurationInfo(string Token) {
            GetDoorConfigurationInfoRequest inValue = new GetDoorConfigurationInfoRequest();
            inValue.Token = Token;
            GetDoorConfigurationInfoResponse retVal = ((AxisDoorControlPort)(this)).GetDoorConfigurationInfo(inValue);
            return retVal.ConfigurationInfo;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetDoorScheduleConfigurationResponse AxisDoorControlPort.SetDoorScheduleConfiguration(SetDoorScheduleConfigurationRequest request) {
            return base.Channel.SetDoorScheduleConfiguration(request);
        }
        
        /// <remarks/>
        public string[] SetDoorScheduleConfiguration(DoorScheduleConfiguration[] DoorScheduleConfiguration) {
            SetDoorScheduleConfigurationRequest inValue = new SetDoorScheduleConfigurationRequest();
            inValue.DoorScheduleConfiguration = DoorScheduleConfiguration;
            SetDoorScheduleConfigurationResponse retVal = ((AxisDoorControlPort)(this)).SetDoorScheduleConfiguration(inValue);
            return retVal.Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorScheduleConfigurationListResponse AxisDoorControlPort.GetDoorScheduleConfigurationList(GetDoorScheduleConfigurationListRequest request) {
            return base.Channel.GetDoorScheduleConfigurationList(request);
        }
        
        /// <remarks/>
        public string GetDoorScheduleConfigurationList(System.Nullable<int> Limit, string StartReference, out DoorScheduleConfiguration[] DoorScheduleConfiguration) {
            GetDoorScheduleConfigurationListRequest inValue = new GetDoorScheduleConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetDoorScheduleConfigurationListResponse retVal = ((AxisDoorControlPort)(this)).GetDoorScheduleConfigurationList(inValue);
            DoorScheduleConfiguration = retVal.DoorScheduleConfiguration;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorScheduleConfigurationResponse AxisDoorControlPort.GetDoorScheduleConfiguration(GetDoorScheduleConfigurationRequest request) {
            return base.Channel.GetDoorScheduleConfiguration(request);
        }
        
        /// <remarks/>
        public DoorScheduleConfiguration[] GetDoorScheduleConfiguration(string[] Token) {
            GetDoorScheduleConfigurationRequest inValue = new GetDoorScheduleConfigurationRequest();
            inValue.Token = Token;
            GetDoorScheduleConfigurationResponse retVal = ((AxisDoorControlPort)(this)).GetDoorScheduleConfiguration(inValue);
            return retVal.DoorScheduleConfiguration;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveDoorScheduleConfigurationResponse AxisDoorControlPort.RemoveDoorScheduleConfiguration(RemoveDoorScheduleConfigurationRequest request) {
            return base.Channel.RemoveDoorScheduleConfiguration(request);
        }
        
        /// <remarks/>
        public void RemoveDoorScheduleConfiguration(string[] Token) {
            RemoveDoorScheduleConfigurationRequest inValue = new RemoveDoorScheduleConfigurationRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemoveDoorScheduleConfiguration(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AccessDoorWithoutUnlockResponse AxisDoorControlPort.AccessDoorWithoutUnlock(AccessDoorWithoutUnlockRequest request) {
            return base.Channel.AccessDoorWithoutUnlock(request);
        }
        
        /// <remarks/>
        public void AccessDoorWithoutUnlock(string Token, bool UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, AccessDoorWithoutUnlockExtension Extension) {
            AccessDoorWithoutUnlockRequest inValue = new AccessDoorWithoutUnlockRequest();
            inValue.Token = Token;
            inValue.UseExtendedTime = UseExtendedTime;
            inValue.AccessTime = AccessTime;
            inValue.OpenTooLongTime = OpenTooLongTime;
            inValue.PreAlarmTime = PreAlarmTime;
            inValue.Extension = Extension;
            ((AxisDoorControlPort)(this)).AccessDoorWithoutUnlock(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetDoorResponse AxisDoorControlPort.SetDoor(SetDoorRequest request) {
            return base.Channel.SetDoor(request);
        }
        
        /// <remarks/>
        public string[] SetDoor(Door[] Door) {
            SetDoorRequest inValue = new SetDoorRequest();
            inValue.Door = Door;
            SetDoorResponse retVal = ((AxisDoorControlPort)(this)).SetDoor(inValue);
            return retVal.Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorListResponse AxisDoorControlPort.GetDoorList(GetDoorListRequest request) {
            return base.Channel.GetDoorList(request);
        }
        
        /// <remarks/>
        public string GetDoorList(System.Nullable<int> Limit, string StartReference, out Door[] Door) {
            GetDoorListRequest inValue = new GetDoorListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetDoorListResponse retVal = ((AxisDoorControlPort)(this)).GetDoorList(inValue);
            Door = retVal.Door;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorResponse AxisDoorControlPort.GetDoor(GetDoorRequest request) {
            return base.Channel.GetDoor(request);
        }
        
        /// <remarks/>
        public Door[] GetDoor(string[] Token) {
            GetDoorRequest inValue = new GetDoorRequest();
            inValue.Token = Token;
            GetDoorResponse retVal = ((AxisDoorControlPort)(this)).GetDoor(inValue);
            return retVal.Door;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemoveDoorResponse AxisDoorControlPort.RemoveDoor(RemoveDoorRequest request) {
            return base.Channel.RemoveDoor(request);
        }
        
        /// <remarks/>
        public void RemoveDoor(string[] Token) {
            RemoveDoorRequest inValue = new RemoveDoorRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemoveDoor(inValue);
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetDoorPriorityStateResponse AxisDoorControlPort.GetDoorPriorityState(GetDoorPriorityStateRequest request) {
            return base.Channel.GetDoorPriorityState(request);
        }
        
        /// <remarks/>
        public DoorPriorityAction[] GetDoorPriorityState(string Token) {
            GetDoorPriorityStateRequest inValue = new GetDoorPriorityStateRequest();
            inValue.Token = Token;
            GetDoorPriorityStateResponse retVal = ((AxisDoorControlPort)(this)).GetDoorPriorityState(inValue);
            return retVal.DoorPriorityAction;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        SetPriorityConfigurationResponse AxisDoorControlPort.SetPriorityConfiguration(SetPriorityConfigurationRequest request) {
            return base.Channel.SetPriorityConfiguration(request);
        }
        
        /// <remarks/>
        public string[] SetPriorityConfiguration(PriorityConfiguration[] PriorityConfiguration) {
            SetPriorityConfigurationRequest inValue = new SetPriorityConfigurationRequest();
            inValue.PriorityConfiguration = PriorityConfiguration;
            SetPriorityConfigurationResponse retVal = ((AxisDoorControlPort)(this)).SetPriorityConfiguration(inValue);
            return retVal.Token;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetPriorityConfigurationListResponse AxisDoorControlPort.GetPriorityConfigurationList(GetPriorityConfigurationListRequest request) {
            return base.Channel.GetPriorityConfigurationList(request);
        }
        
        /// <remarks/>
        public string GetPriorityConfigurationList(int Limit, string StartReference, out PriorityConfiguration[] PriorityConfiguration) {
            GetPriorityConfigurationListRequest inValue = new GetPriorityConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            GetPriorityConfigurationListResponse retVal = ((AxisDoorControlPort)(this)).GetPriorityConfigurationList(inValue);
            PriorityConfiguration = retVal.PriorityConfiguration;
            return retVal.NextStartReference;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetPriorityConfigurationResponse AxisDoorControlPort.GetPriorityConfiguration(GetPriorityConfigurationRequest request) {
            return base.Channel.GetPriorityConfiguration(request);
        }
        
        /// <remarks/>
        public PriorityConfiguration[] GetPriorityConfiguration(string[] Token) {
            GetPriorityConfigurationRequest inValue = new GetPriorityConfigurationRequest();
            inValue.Token = Token;
            GetPriorityConfigurationResponse retVal = ((AxisDoorControlPort)(this)).GetPriorityConfiguration(inValue);
            return retVal.PriorityConfiguration;
        }
        
        /// <remarks/>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        RemovePriorityConfigurationResponse AxisDoorControlPort.RemovePriorityConfiguration(RemovePriorityConfigurationRequest request) {
            return base.Channel.RemovePriorityConfiguration(request);
        }
        
        /// <remarks/>
        public void RemovePriorityConfiguration(string[] Token) {
            RemovePriorityConfigurationRequest inValue = new RemovePriorityConfigurationRequest();
            inValue.Token = Token;
            ((AxisDoorControlPort)(this)).RemovePriorityConfiguration(inValue);
        }
        
        /// <remarks/>
        public void ReleaseDoor(string Token, string PriorityLevel, ReleaseDoorExtension Extension) {
            base.Channel.ReleaseDoor(Token, PriorityLevel, Extension);
        }
    }
}

#pragma warning restore 1591
