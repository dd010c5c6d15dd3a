namespace AxisInterface.TriggerAndMacroActionService {
    using System.Xml.Serialization;
    using System;
    using System.ServiceModel;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/action1", ConfigurationName="TriggerAndMacroActionService.Action")]
    public interface Action {
        
        // CODEGEN: Generating message contract since element name ActionTemplates from namespace http://www.axis.com/vapix/ws/action1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/GetActionTemplates", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ActionTemplates")]
        GetActionTemplatesResponse GetActionTemplates(GetActionTemplatesRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/AddActionConfiguration", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ActionTemplateNotFoundFault), Action="http://www.axis.com/vapix/ws/action1/AddActionConfiguration", Name="ActionTemplateNotFoundFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ParametersMissmatchFault), Action="http://www.axis.com/vapix/ws/action1/AddActionConfiguration", Name="ParametersMissmatchFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InvalidActionConfigurationFault), Action="http://www.axis.com/vapix/ws/action1/AddActionConfiguration", Name="InvalidActionConfigurationFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ConfigurationID")]
        AddActionConfigurationResponse AddActionConfiguration(AddActionConfigurationRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/RemoveActionConfiguration", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ActionConfigurationNotFoundFault), Action="http://www.axis.com/vapix/ws/action1/RemoveActionConfiguration", Name="ActionConfigurationNotFoundFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ActionConfigurationIsInUseFault), Action="http://www.axis.com/vapix/ws/action1/RemoveActionConfiguration", Name="ActionConfigurationIsInUseFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveActionConfigurationResponse RemoveActionConfiguration(RemoveActionConfigurationRequest request);

        // CODEGEN: Generating message contract since element name ActionConfigurations from namespace http://www.axis.com/vapix/ws/action1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/GetActionConfigurations", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ActionConfigurations")]
        GetActionConfigurationsResponse GetActionConfigurations(GetActionConfigurationsRequest request);

        // CODEGEN: Generating message contract since element name RecipientTemplates from namespace http://www.axis.com/vapix/ws/action1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/GetRecipientTemplates", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RecipientTemplates")]
        GetRecipientTemplatesResponse GetRecipientTemplates(GetRecipientTemplatesRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/AddRecipientConfiguration", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.RecipientTemplateNotFoundFault), Action="http://www.axis.com/vapix/ws/action1/AddRecipientConfiguration", Name="RecipientTemplateNotFoundFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ParametersMissmatchFault), Action="http://www.axis.com/vapix/ws/action1/AddRecipientConfiguration", Name="ParametersMissmatchFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ConfigurationID")]
        AddRecipientConfigurationResponse AddRecipientConfiguration(AddRecipientConfigurationRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/RemoveRecipientConfiguration", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.RecipientConfigurationNotFoundFault), Action="http://www.axis.com/vapix/ws/action1/RemoveRecipientConfiguration", Name="RecipientConfigurationNotFoundFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveRecipientConfigurationResponse RemoveRecipientConfiguration(RemoveRecipientConfigurationRequest request);

        // CODEGEN: Generating message contract since element name RecipientConfigurations from namespace http://www.axis.com/vapix/ws/action1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/GetRecipientConfigurations", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RecipientConfigurations")]
        GetRecipientConfigurationsResponse GetRecipientConfigurations(GetRecipientConfigurationsRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/AddActionRule", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InvalidConditionFilterFault), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="InvalidConditionFilterFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ActionConfigurationNotFoundFault), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="ActionConfigurationNotFoundFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InsufficientActivationRuleFault), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="InsufficientActivationRuleFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InvalidActivationTimeoutFault), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="InvalidActivationTimeoutFault")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InvalidFilterFaultType), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="InvalidFilterFault", Namespace="http://docs.oasis-open.org/wsn/b-2")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.TopicExpressionDialectUnknownFaultType), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="TopicExpressionDialectUnknownFault", Namespace="http://docs.oasis-open.org/wsn/b-2")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InvalidTopicExpressionFaultType), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="InvalidTopicExpressionFault", Namespace="http://docs.oasis-open.org/wsn/b-2")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.InvalidMessageContentExpressionFaultType), Action="http://www.axis.com/vapix/ws/action1/AddActionRule", Name="InvalidMessageContentExpressionFault", Namespace="http://docs.oasis-open.org/wsn/b-2")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="RuleID")]
        AddActionRuleResponse AddActionRule(AddActionRuleRequest request);

        // CODEGEN: Generating message contract since element name ActionRules from namespace http://www.axis.com/vapix/ws/action1 is not marked nillable
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/GetActionRules", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="ActionRules")]
        GetActionRulesResponse GetActionRules(GetActionRulesRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/action1/RemoveActionRule", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(AxisInterface.TriggerAndMacroActionService.ActionRuleNotFoundFault), Action="http://www.axis.com/vapix/ws/action1/RemoveActionRule", Name="ActionRuleNotFoundFault")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        RemoveActionRuleResponse RemoveActionRule(RemoveActionRuleRequest request);
    }
}
