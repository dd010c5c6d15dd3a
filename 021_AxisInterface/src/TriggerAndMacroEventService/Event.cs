namespace AxisInterface.TriggerAndMacroEventService {
    using System.Xml.Serialization;
    using System;
    using System.ServiceModel;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/event1", ConfigurationName="TriggerAndMacroEventService.Event")]
    public interface Event {
        
        // CODEGEN: Generating message contract since element name TopicSet from namespace http://www.axis.com/vapix/ws/event1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/event1/GetEventInstances", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ExtensibleDocumented))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="TopicSet")]
        GetEventInstancesResponse GetEventInstances(GetEventInstancesRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/event1/AddScheduledEvent", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroEventService.InvalidScheduleFault), Action="http://www.axis.com/vapix/ws/event1/AddScheduledEvent", Name="InvalidScheduleFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroEventService.InvalidScheduledEventIDFault), Action="http://www.axis.com/vapix/ws/event1/AddScheduledEvent", Name="InvalidScheduledEventIDFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ScheduledEventAlreadyExistsFault), Action="http://www.axis.com/vapix/ws/event1/AddScheduledEvent", Name="ScheduledEventAlreadyExistsFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ExtensibleDocumented))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="EventID")]
        string AddScheduledEvent(AxisInterface.TriggerAndMacroEventService.NewScheduledEvent NewScheduledEvent);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/event1/RemoveScheduledEvent", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ScheduledEventNotFoundFault), Action="http://www.axis.com/vapix/ws/event1/RemoveScheduledEvent", Name="ScheduledEventNotFoundFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ExtensibleDocumented))]
        void RemoveScheduledEvent(string EventID);
        
        // CODEGEN: Generating message contract since element name ScheduledEvents from namespace http://www.axis.com/vapix/ws/event1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/event1/GetScheduledEvents", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ExtensibleDocumented))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ScheduledEvents")]
        GetScheduledEventsResponse GetScheduledEvents(GetScheduledEventsRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/event1/ChangeVirtualInputState", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(AxisInterface.TriggerAndMacroEventService.ExtensibleDocumented))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="stateChanged")]
        bool ChangeVirtualInputState(int port, bool active);
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/event1")]
    [System.Serializable()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0")]
    public enum ScheduledType {
        
        /// <remarks/>
        Interval,
        
        /// <remarks/>
        Pulse,
    }
}
