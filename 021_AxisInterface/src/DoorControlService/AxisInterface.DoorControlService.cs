namespace AxisInterface.DoorControlService {
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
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
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum DoorFaultState {
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        NotInFault,
        
        /// <remarks/>
        FaultDetected,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum DoorMode {
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        Locked,
        
        /// <remarks/>
        Unlocked,
        
        /// <remarks/>
        Accessed,
        
        /// <remarks/>
        Blocked,
        
        /// <remarks/>
        LockedDown,
        
        /// <remarks/>
        LockedOpen,
        
        /// <remarks/>
        DoubleLocked,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum DoorPhysicalState {
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        Open,
        
        /// <remarks/>
        Closed,
        
        /// <remarks/>
        Fault,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum DoorTamperState {
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        NotInTamper,
        
        /// <remarks/>
        TamperDetected,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.onvif.org/ver10/doorcontrol/wsdl")]
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum LockPhysicalState {
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        Locked,
        
        /// <remarks/>
        Unlocked,
        
        /// <remarks/>
        Fault,
    }
}
