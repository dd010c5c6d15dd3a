namespace AxisInterface.AxisIdPointService {
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/IdPoint")]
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
