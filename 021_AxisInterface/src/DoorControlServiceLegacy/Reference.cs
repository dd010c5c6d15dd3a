namespace AxisInterface.DoorControlServiceLegacy {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetPriorityConfigurationListResponse", WrapperNamespace="http://www.onvif.org/ver10/doorcontrol/wsdl", IsWrapped=true)]
    public class GetPriorityConfigurationListResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=0)]
        public string NextStartReference;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl", Order=1)]
        [System.Xml.Serialization.XmlElementAttribute("PriorityConfiguration")]
        public AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] PriorityConfiguration;
        
        public GetPriorityConfigurationListResponse() {
        }
        
        public GetPriorityConfigurationListResponse(string NextStartReference, AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] PriorityConfiguration) {
            this.NextStartReference = NextStartReference;
            this.PriorityConfiguration = PriorityConfiguration;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class DoorControlPortClient : System.ServiceModel.ClientBase<AxisInterface.DoorControlServiceLegacy.DoorControlPort>, AxisInterface.DoorControlServiceLegacy.DoorControlPort {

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

        public AxisInterface.DoorControlServiceLegacy.ServiceCapabilities GetServiceCapabilities()
        {
            return base.Channel.GetServiceCapabilities();
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetDoorInfoListResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetDoorInfoList(AxisInterface.DoorControlServiceLegacy.GetDoorInfoListRequest request)
        {
            return base.Channel.GetDoorInfoList(request);
        }
        
        public string GetDoorInfoList(
                    System.Nullable<int> Limit, 
                    string StartReference, 
                    out AxisInterface.DoorControlServiceLegacy.DoorInfo[] DoorInfo)
        {
            AxisInterface.DoorControlServiceLegacy.GetDoorInfoListRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetDoorInfoListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.DoorControlServiceLegacy.GetDoorInfoListResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetDoorInfoList(inValue);
            DoorInfo = retVal.DoorInfo;
            return retVal.NextStartReference;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetDoorInfoResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetDoorInfo(AxisInterface.DoorControlServiceLegacy.GetDoorInfoRequest request)
        {
            return base.Channel.GetDoorInfo(request);
        }
        
        public AxisInterface.DoorControlServiceLegacy.DoorInfo[] GetDoorInfo(string[] Token)
        {
            AxisInterface.DoorControlServiceLegacy.GetDoorInfoRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetDoorInfoRequest();
            inValue.Token = Token;
            AxisInterface.DoorControlServiceLegacy.GetDoorInfoResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetDoorInfo(inValue);
            return retVal.DoorInfo;
        }

        public AxisInterface.DoorControlServiceLegacy.DoorState GetDoorState(string Token)
        {
            return base.Channel.GetDoorState(Token);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.AccessDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.AccessDoor(AxisInterface.DoorControlServiceLegacy.AccessDoorRequest request)
        {
            return base.Channel.AccessDoor(request);
        }
        
        public void AccessDoor(
                    string Token, 
                    System.Nullable<bool> UseExtendedTime, 
                    string AccessTime, 
                    string OpenTooLongTime, 
                    string PreAlarmTime, 
                    AxisInterface.DoorControlServiceLegacy.AccessDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.AccessDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.AccessDoorRequest();
            inValue.Token = Token;
            inValue.UseExtendedTime = UseExtendedTime;
            inValue.AccessTime = AccessTime;
            inValue.OpenTooLongTime = OpenTooLongTime;
            inValue.PreAlarmTime = PreAlarmTime;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).AccessDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.LockDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.LockDoor(AxisInterface.DoorControlServiceLegacy.LockDoorRequest request)
        {
            return base.Channel.LockDoor(request);
        }
        
        public void LockDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.LockDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.LockDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.LockDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).LockDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.UnlockDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.UnlockDoor(AxisInterface.DoorControlServiceLegacy.UnlockDoorRequest request)
        {
            return base.Channel.UnlockDoor(request);
        }
        
        public void UnlockDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.UnlockDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.UnlockDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.UnlockDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).UnlockDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.BlockDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.BlockDoor(AxisInterface.DoorControlServiceLegacy.BlockDoorRequest request)
        {
            return base.Channel.BlockDoor(request);
        }
        
        public void BlockDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.BlockDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.BlockDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.BlockDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).BlockDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.LockDownDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.LockDownDoor(AxisInterface.DoorControlServiceLegacy.LockDownDoorRequest request)
        {
            return base.Channel.LockDownDoor(request);
        }
        
        public void LockDownDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.LockDownDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.LockDownDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.LockDownDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).LockDownDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.LockDownReleaseDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.LockDownReleaseDoor(AxisInterface.DoorControlServiceLegacy.LockDownReleaseDoorRequest request)
        {
            return base.Channel.LockDownReleaseDoor(request);
        }
        
        public void LockDownReleaseDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.LockDownReleaseDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.LockDownReleaseDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.LockDownReleaseDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).LockDownReleaseDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.LockOpenDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.LockOpenDoor(AxisInterface.DoorControlServiceLegacy.LockOpenDoorRequest request)
        {
            return base.Channel.LockOpenDoor(request);
        }
        
        public void LockOpenDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.LockOpenDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.LockOpenDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.LockOpenDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).LockOpenDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.LockOpenReleaseDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.LockOpenReleaseDoor(AxisInterface.DoorControlServiceLegacy.LockOpenReleaseDoorRequest request)
        {
            return base.Channel.LockOpenReleaseDoor(request);
        }
        
        public void LockOpenReleaseDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.LockOpenReleaseDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.LockOpenReleaseDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.LockOpenReleaseDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).LockOpenReleaseDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.DoubleLockDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.DoubleLockDoor(AxisInterface.DoorControlServiceLegacy.DoubleLockDoorRequest request)
        {
            return base.Channel.DoubleLockDoor(request);
        }
        
        public void DoubleLockDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.DoubleLockDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.DoubleLockDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.DoubleLockDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).DoubleLockDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.ReleaseDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.ReleaseDoor(AxisInterface.DoorControlServiceLegacy.ReleaseDoorRequest request)
        {
            return base.Channel.ReleaseDoor(request);
        }
        
        public void ReleaseDoor(
                    string Token, 
                    string PriorityLevel, 
                    AxisInterface.DoorControlServiceLegacy.ReleaseDoorExtension Extension)
        {
            AxisInterface.DoorControlServiceLegacy.ReleaseDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.ReleaseDoorRequest();
            inValue.Token = Token;
            inValue.PriorityLevel = PriorityLevel;
            inValue.Extension = Extension;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).ReleaseDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.SetDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.SetDoor(AxisInterface.DoorControlServiceLegacy.SetDoorRequest request)
        {
            return base.Channel.SetDoor(request);
        }
        
        public string[] SetDoor(AxisInterface.DoorControlServiceLegacy.Door[] Door)
        {
            AxisInterface.DoorControlServiceLegacy.SetDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.SetDoorRequest();
            inValue.Door = Door;
            AxisInterface.DoorControlServiceLegacy.SetDoorResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).SetDoor(inValue);
            return retVal.Token;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetDoorListResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetDoorList(AxisInterface.DoorControlServiceLegacy.GetDoorListRequest request)
        {
            return base.Channel.GetDoorList(request);
        }
        
        public string GetDoorList(
                    System.Nullable<int> Limit, 
                    string StartReference, 
                    out AxisInterface.DoorControlServiceLegacy.Door[] Door)
        {
            AxisInterface.DoorControlServiceLegacy.GetDoorListRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetDoorListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.DoorControlServiceLegacy.GetDoorListResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetDoorList(inValue);
            Door = retVal.Door;
            return retVal.NextStartReference;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetDoor(AxisInterface.DoorControlServiceLegacy.GetDoorRequest request)
        {
            return base.Channel.GetDoor(request);
        }
        
        public AxisInterface.DoorControlServiceLegacy.Door[] GetDoor(string[] Token)
        {
            AxisInterface.DoorControlServiceLegacy.GetDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetDoorRequest();
            inValue.Token = Token;
            AxisInterface.DoorControlServiceLegacy.GetDoorResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetDoor(inValue);
            return retVal.Door;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.RemoveDoorResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.RemoveDoor(AxisInterface.DoorControlServiceLegacy.RemoveDoorRequest request)
        {
            return base.Channel.RemoveDoor(request);
        }
        
        public void RemoveDoor(string[] Token)
        {
            AxisInterface.DoorControlServiceLegacy.RemoveDoorRequest inValue = new AxisInterface.DoorControlServiceLegacy.RemoveDoorRequest();
            inValue.Token = Token;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).RemoveDoor(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetDoorPriorityStateResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetDoorPriorityState(AxisInterface.DoorControlServiceLegacy.GetDoorPriorityStateRequest request)
        {
            return base.Channel.GetDoorPriorityState(request);
        }
        
        public AxisInterface.DoorControlServiceLegacy.DoorPriorityAction[] GetDoorPriorityState(string Token)
        {
            AxisInterface.DoorControlServiceLegacy.GetDoorPriorityStateRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetDoorPriorityStateRequest();
            inValue.Token = Token;
            AxisInterface.DoorControlServiceLegacy.GetDoorPriorityStateResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetDoorPriorityState(inValue);
            return retVal.DoorPriorityAction;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.SetPriorityConfigurationResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.SetPriorityConfiguration(AxisInterface.DoorControlServiceLegacy.SetPriorityConfigurationRequest request)
        {
            return base.Channel.SetPriorityConfiguration(request);
        }
        
        public string[] SetPriorityConfiguration(AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] PriorityConfiguration)
        {
            AxisInterface.DoorControlServiceLegacy.SetPriorityConfigurationRequest inValue = new AxisInterface.DoorControlServiceLegacy.SetPriorityConfigurationRequest();
            inValue.PriorityConfiguration = PriorityConfiguration;
            AxisInterface.DoorControlServiceLegacy.SetPriorityConfigurationResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).SetPriorityConfiguration(inValue);
            return retVal.Token;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationListResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetPriorityConfigurationList(AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationListRequest request)
        {
            return base.Channel.GetPriorityConfigurationList(request);
        }
        
        public string GetPriorityConfigurationList(
                    System.Nullable<int> Limit, 
                    string StartReference, 
                    out AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] PriorityConfiguration)
        {
            AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationListRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationListRequest();
            inValue.Limit = Limit;
            inValue.StartReference = StartReference;
            AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationListResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetPriorityConfigurationList(inValue);
            PriorityConfiguration = retVal.PriorityConfiguration;
            return retVal.NextStartReference;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.GetPriorityConfiguration(AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationRequest request)
        {
            return base.Channel.GetPriorityConfiguration(request);
        }
        
        public AxisInterface.DoorControlServiceLegacy.PriorityConfiguration[] GetPriorityConfiguration(string[] Token)
        {
            AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationRequest inValue = new AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationRequest();
            inValue.Token = Token;
            AxisInterface.DoorControlServiceLegacy.GetPriorityConfigurationResponse retVal = ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).GetPriorityConfiguration(inValue);
            return retVal.PriorityConfiguration;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        AxisInterface.DoorControlServiceLegacy.RemovePriorityConfigurationResponse AxisInterface.DoorControlServiceLegacy.DoorControlPort.RemovePriorityConfiguration(AxisInterface.DoorControlServiceLegacy.RemovePriorityConfigurationRequest request)
        {
            return base.Channel.RemovePriorityConfiguration(request);
        }
        
        public void RemovePriorityConfiguration(string[] Token)
        {
            AxisInterface.DoorControlServiceLegacy.RemovePriorityConfigurationRequest inValue = new AxisInterface.DoorControlServiceLegacy.RemovePriorityConfigurationRequest();
            inValue.Token = Token;
            ((AxisInterface.DoorControlServiceLegacy.DoorControlPort)(this)).RemovePriorityConfiguration(inValue);
        }
    }
}

namespace AxisInterface.AxisRemoteIO {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/axrio")]
    public class Device : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string nameField;

        private string mACAddressField;

        private string iPAddressField;

        private string usernameField;

        private string passwordField;

        private string uUIDField;

        private string tokenField;

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
                this.RaisePropertyChanged("Name");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string MACAddress {
            get {
                return this.mACAddressField;
            }
            set {
                this.mACAddressField = value;
                this.RaisePropertyChanged("MACAddress");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string IPAddress {
            get {
                return this.iPAddressField;
            }
            set {
                this.iPAddressField = value;
                this.RaisePropertyChanged("IPAddress");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string Username {
            get {
                return this.usernameField;
            }
            set {
                this.usernameField = value;
                this.RaisePropertyChanged("Username");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string Password {
            get {
                return this.passwordField;
            }
            set {
                this.passwordField = value;
                this.RaisePropertyChanged("Password");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public string UUID {
            get {
                return this.uUIDField;
            }
            set {
                this.uUIDField = value;
                this.RaisePropertyChanged("UUID");
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string token {
            get {
                return this.tokenField;
            }
            set {
                this.tokenField = value;
                this.RaisePropertyChanged("token");
            }
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
