namespace DalleMex.OnvifDoorControlService
{
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System.ServiceModel;
    using System.Threading.Tasks;

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class DoorControlPortClient : System.ServiceModel.ClientBase<DalleMex.OnvifDoorControlService.DoorControlPort>, DalleMex.OnvifDoorControlService.DoorControlPort
    {

        public DoorControlPortClient()
        {
        }

        public DoorControlPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }

        public DoorControlPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public DoorControlPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public DoorControlPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }

        public DalleMex.OnvifDoorControlService.ServiceCapabilities GetServiceCapabilities()
        {
            return base.Channel.GetServiceCapabilities();
        }

        public System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.ServiceCapabilities> GetServiceCapabilitiesAsync()
        {
            return base.Channel.GetServiceCapabilitiesAsync();
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.OnvifDoorControlService.GetDoorInfoListResponse DalleMex.OnvifDoorControlService.DoorControlPort.GetDoorInfoList(DalleMex.OnvifDoorControlService.GetDoorInfoListRequest request)
        {
            return base.Channel.GetDoorInfoList(request);
        }
        
        public string GetDoorInfoList(int Limit, string StartReference, out DalleMex.OnvifDoorControlService.DoorInfo[] DoorInfo)
        {
            DalleMex.OnvifDoorControlService.GetDoorInfoListRequest inValue = new DalleMex.OnvifDoorControlService.GetDoorInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            DalleMex.OnvifDoorControlService.GetDoorInfoListResponse retVal = ((DalleMex.OnvifDoorControlService.DoorControlPort)(this)).GetDoorInfoList(inValue);
            DoorInfo = retVal.DoorInfo;
            return retVal.NextStartReference;
        }
        
        public System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.GetDoorInfoListResponse> GetDoorInfoListAsync(DalleMex.OnvifDoorControlService.GetDoorInfoListRequest request)
        {
            return base.Channel.GetDoorInfoListAsync(request);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.OnvifDoorControlService.GetDoorInfoResponse DalleMex.OnvifDoorControlService.DoorControlPort.GetDoorInfo(DalleMex.OnvifDoorControlService.GetDoorInfoRequest request)
        {
            return base.Channel.GetDoorInfo(request);
        }

        public DalleMex.OnvifDoorControlService.DoorInfo[] GetDoorInfo(string[] Token)
        {
            DalleMex.OnvifDoorControlService.GetDoorInfoRequest inValue = new DalleMex.OnvifDoorControlService.GetDoorInfoRequest();
            inValue.Token = Token;
            DalleMex.OnvifDoorControlService.GetDoorInfoResponse retVal = ((DalleMex.OnvifDoorControlService.DoorControlPort)(this)).GetDoorInfo(inValue);
            return retVal.DoorInfo;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.GetDoorInfoResponse> DalleMex.OnvifDoorControlService.DoorControlPort.GetDoorInfoAsync(DalleMex.OnvifDoorControlService.GetDoorInfoRequest request)
        {
            return base.Channel.GetDoorInfoAsync(request);
        }

        public System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.GetDoorInfoResponse> GetDoorInfoAsync(string[] Token)
        {
            DalleMex.OnvifDoorControlService.GetDoorInfoRequest inValue = new DalleMex.OnvifDoorControlService.GetDoorInfoRequest();
            inValue.Token = Token;
            return ((DalleMex.OnvifDoorControlService.DoorControlPort)(this)).GetDoorInfoAsync(inValue);
        }

        public DalleMex.OnvifDoorControlService.DoorState GetDoorState(string Token)
        {
            return base.Channel.GetDoorState(Token);
        }

        public System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.DoorState> GetDoorStateAsync(string Token)
        {
            return base.Channel.GetDoorStateAsync(Token);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DalleMex.OnvifDoorControlService.AccessDoorResponse DalleMex.OnvifDoorControlService.DoorControlPort.AccessDoor(DalleMex.OnvifDoorControlService.AccessDoorRequest request)
        {
            return base.Channel.AccessDoor(request);
        }

        public void AccessDoor(string Token, bool UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, DalleMex.OnvifDoorControlService.AccessDoorExtension Extension)
        {
            DalleMex.OnvifDoorControlService.AccessDoorRequest inValue = new DalleMex.OnvifDoorControlService.AccessDoorRequest();
            inValue.Token = Token;
            inValue.UseExtendedTime = UseExtendedTime;
            inValue.AccessTime = AccessTime;
            inValue.OpenTooLongTime = OpenTooLongTime;
            inValue.PreAlarmTime = PreAlarmTime;
            inValue.Extension = Extension;
            ((DalleMex.OnvifDoorControlService.DoorControlPort)(this)).AccessDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.AccessDoorResponse> DalleMex.OnvifDoorControlService.DoorControlPort.AccessDoorAsync(DalleMex.OnvifDoorControlService.AccessDoorRequest request)
        {
            return base.Channel.AccessDoorAsync(request);
        }

        public System.Threading.Tasks.Task<DalleMex.OnvifDoorControlService.AccessDoorResponse> AccessDoorAsync(string Token, bool UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, DalleMex.OnvifDoorControlService.AccessDoorExtension Extension)
        {
            DalleMex.OnvifDoorControlService.AccessDoorRequest inValue = new DalleMex.OnvifDoorControlService.AccessDoorRequest();
            inValue.Token = Token;
            inValue.UseExtendedTime = UseExtendedTime;
            inValue.AccessTime = AccessTime;
            inValue.OpenTooLongTime = OpenTooLongTime;
            inValue.PreAlarmTime = PreAlarmTime;
            inValue.Extension = Extension;
            return ((DalleMex.OnvifDoorControlService.DoorControlPort)(this)).AccessDoorAsync(inValue);
        }

        public void LockDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockDoorExtension Extension)
        {
            base.Channel.LockDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task LockDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockDoorExtension Extension)
        {
            return base.Channel.LockDoorAsync(Token, PriorityLevel, Extension);
        }

        public void UnlockDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.UnlockDoorExtension Extension)
        {
            base.Channel.UnlockDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task UnlockDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.UnlockDoorExtension Extension)
        {
            return base.Channel.UnlockDoorAsync(Token, PriorityLevel, Extension);
        }

        public void BlockDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.BlockDoorExtension Extension)
        {
            base.Channel.BlockDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task BlockDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.BlockDoorExtension Extension)
        {
            return base.Channel.BlockDoorAsync(Token, PriorityLevel, Extension);
        }

        public void LockDownDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockDownDoorExtension Extension)
        {
            base.Channel.LockDownDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task LockDownDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockDownDoorExtension Extension)
        {
            return base.Channel.LockDownDoorAsync(Token, PriorityLevel, Extension);
        }

        public void LockDownReleaseDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockDownReleaseDoorExtension Extension)
        {
            base.Channel.LockDownReleaseDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task LockDownReleaseDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockDownReleaseDoorExtension Extension)
        {
            return base.Channel.LockDownReleaseDoorAsync(Token, PriorityLevel, Extension);
        }

        public void LockOpenDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockOpenDoorExtension Extension)
        {
            base.Channel.LockOpenDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task LockOpenDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockOpenDoorExtension Extension)
        {
            return base.Channel.LockOpenDoorAsync(Token, PriorityLevel, Extension);
        }

        public void LockOpenReleaseDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockOpenReleaseDoorExtension Extension)
        {
            base.Channel.LockOpenReleaseDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task LockOpenReleaseDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.LockOpenReleaseDoorExtension Extension)
        {
            return base.Channel.LockOpenReleaseDoorAsync(Token, PriorityLevel, Extension);
        }

        public void DoubleLockDoor(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.DoubleLockDoorExtension Extension)
        {
            base.Channel.DoubleLockDoor(Token, PriorityLevel, Extension);
        }

        public System.Threading.Tasks.Task DoubleLockDoorAsync(string Token, string PriorityLevel, DalleMex.OnvifDoorControlService.DoubleLockDoorExtension Extension)
        {
            return base.Channel.DoubleLockDoorAsync(Token, PriorityLevel, Extension);
        }
    }
}
