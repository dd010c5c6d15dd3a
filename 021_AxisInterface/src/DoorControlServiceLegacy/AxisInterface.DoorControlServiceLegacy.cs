namespace AxisInterface.DoorControlServiceLegacy {
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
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
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    public enum DoorAlarmState {
        
        /// <remarks/>
        Normal,
        
        /// <remarks/>
        DoorForcedOpen,
        
        /// <remarks/>
        DoorOpenTooLong,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0")]
    public enum DoorFaultState {
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        NotInFault,
        
        /// <remarks/>
        FaultDetected,
    }
}
