// Service contract and client of the DoorControlService proxy, with the operations that AxisController calls.
namespace AxisInterface.DoorControlService {

    /// <summary>
    /// Contract in the ONVIF door control namespace. AxisServiceClients.Create reads the
    /// contract-level XmlSerializerFormatAttribute below and adds an XmlSerializerOperationBehavior
    /// to every operation that lacks one, so all operations use the XmlSerializer, and
    /// SupportFaults lets fault details be deserialized with it as well.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
    public interface DoorControlPort {
        /// <summary>
        /// Parameters are wrapped in an AccessDoor element in the contract namespace, with one
        /// child element per parameter named after that parameter, so renaming Token or AccessTime
        /// changes the XML the device receives.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/AccessDoor", ReplyAction="*")]
        void AccessDoor(string Token, System.Nullable<bool> UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, AccessDoorExtension Extension);
        /// <summary>
        /// The return attribute names the response child element DoorState, and the reply's state
        /// is read from that element.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/GetDoorState", ReplyAction="*")]
        [return: System.ServiceModel.MessageParameterAttribute(Name="DoorState")]
        DoorState GetDoorState(string Token);
        /// <summary>
        /// Void operations are still request-reply, since none is marked IsOneWay, so the call
        /// waits for the device's answer and a SOAP fault surfaces as an exception.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/UnlockDoor", ReplyAction="*")]
        void UnlockDoor(string Token, string Reason, UnlockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDoor", ReplyAction="*")]
        void LockDoor(string Token, string Reason, LockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownDoor", ReplyAction="*")]
        void LockDownDoor(string Token, string Reason, LockDownDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockDownReleaseDoor", ReplyAction="*")]
        void LockDownReleaseDoor(string Token, string Reason, LockDownReleaseDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenDoor", ReplyAction="*")]
        void LockOpenDoor(string Token, string Reason, LockOpenDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/LockOpenReleaseDoor", ReplyAction="*")]
        void LockOpenReleaseDoor(string Token, string Reason, LockOpenReleaseDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/BlockDoor", ReplyAction="*")]
        void BlockDoor(string Token, string Reason, BlockDoorExtension Extension);
        [System.ServiceModel.OperationContractAttribute(Action="http://www.onvif.org/ver10/doorcontrol/wsdl/DoubleLockDoor", ReplyAction="*")]
        void DoubleLockDoor(string Token, string Reason, DoubleLockDoorExtension Extension);
    }

    public partial class DoorControlPortClient : System.ServiceModel.ClientBase<DoorControlPort>, DoorControlPort {
        /// <summary>
        /// Matches the make delegate signature to which AxisServiceClients.Create passes the
        /// binding and endpoint address.
        /// </summary>
        public DoorControlPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Each member forwards its arguments unchanged to the channel proxy for DoorControlPort;
        /// because the class also implements the interface, callers can hold the client as a
        /// DoorControlPort.
        /// </summary>
        public void AccessDoor(string Token, System.Nullable<bool> UseExtendedTime, string AccessTime, string OpenTooLongTime, string PreAlarmTime, AccessDoorExtension Extension) { Channel.AccessDoor(Token, UseExtendedTime, AccessTime, OpenTooLongTime, PreAlarmTime, Extension); }
        /// <summary>
        /// Returns the deserialized DoorState without checks, so its properties hold whatever the
        /// DoorState element contained.
        /// </summary>
        public DoorState GetDoorState(string Token) { return Channel.GetDoorState(Token); }
        public void UnlockDoor(string Token, string Reason, UnlockDoorExtension Extension) { Channel.UnlockDoor(Token, Reason, Extension); }
        public void LockDoor(string Token, string Reason, LockDoorExtension Extension) { Channel.LockDoor(Token, Reason, Extension); }
        public void LockDownDoor(string Token, string Reason, LockDownDoorExtension Extension) { Channel.LockDownDoor(Token, Reason, Extension); }
        public void LockDownReleaseDoor(string Token, string Reason, LockDownReleaseDoorExtension Extension) { Channel.LockDownReleaseDoor(Token, Reason, Extension); }
        public void LockOpenDoor(string Token, string Reason, LockOpenDoorExtension Extension) { Channel.LockOpenDoor(Token, Reason, Extension); }
        public void LockOpenReleaseDoor(string Token, string Reason, LockOpenReleaseDoorExtension Extension) { Channel.LockOpenReleaseDoor(Token, Reason, Extension); }
        public void BlockDoor(string Token, string Reason, BlockDoorExtension Extension) { Channel.BlockDoor(Token, Reason, Extension); }
        public void DoubleLockDoor(string Token, string Reason, DoubleLockDoorExtension Extension) { Channel.DoubleLockDoor(Token, Reason, Extension); }
    }
}
