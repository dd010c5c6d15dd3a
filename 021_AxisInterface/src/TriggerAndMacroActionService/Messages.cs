// Message contracts of the TriggerAndMacroActionService proxy and its client, with the operations that the controllers call.
namespace AxisInterface.TriggerAndMacroActionService {

    [System.ServiceModel.MessageContractAttribute(WrapperName="GetActionTemplates", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetActionTemplatesRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetActionTemplatesResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetActionTemplatesResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="AddActionConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class AddActionConfigurationRequest {
        /// <summary>
        /// The only body member of the AddActionConfiguration wrapper, so Order 0 fixes its place
        /// and nothing else is sent.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        public NewActionConfiguration NewActionConfiguration;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="AddActionConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class AddActionConfigurationResponse {
        /// <summary>
        /// The reply carries only the new ConfigurationID, which AddActionConfiguration in
        /// ActionClient returns to its caller.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        public string ConfigurationID;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveActionConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class RemoveActionConfigurationRequest {
        /// <summary>
        /// Identifies the configuration to remove by the same ConfigurationID string that
        /// AddActionConfiguration returns.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        public string ConfigurationID;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveActionConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class RemoveActionConfigurationResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetActionConfigurations", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetActionConfigurationsRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetActionConfigurationsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetActionConfigurationsResponse {
        /// <summary>
        /// XmlArrayItem turns this array into one ActionConfigurations element that holds an
        /// ActionConfiguration child for each entry, unlike the flat repeated elements used
        /// elsewhere in these proxies.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute("ActionConfiguration", IsNullable=false)]
        public ActionConfiguration[] ActionConfigurations;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetRecipientTemplates", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetRecipientTemplatesRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetRecipientTemplatesResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetRecipientTemplatesResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="AddRecipientConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class AddRecipientConfigurationRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="AddRecipientConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class AddRecipientConfigurationResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveRecipientConfiguration", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class RemoveRecipientConfigurationRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveRecipientConfigurationResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class RemoveRecipientConfigurationResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetRecipientConfigurations", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetRecipientConfigurationsRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetRecipientConfigurationsResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetRecipientConfigurationsResponse {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="AddActionRule", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class AddActionRuleRequest {
        /// <summary>
        /// The whole rule definition goes out as a single NewActionRule element inside the
        /// AddActionRule wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        public NewActionRule NewActionRule;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="AddActionRuleResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class AddActionRuleResponse {
        /// <summary>
        /// The reply holds only the RuleID string, which ActionClient.AddActionRule hands back.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        public string RuleID;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetActionRules", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetActionRulesRequest {
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetActionRulesResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class GetActionRulesResponse {
        /// <summary>
        /// Read as an ActionRules list element that holds one ActionRule child per rule.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute("ActionRule", IsNullable=false)]
        public ActionRule[] ActionRules;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveActionRule", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class RemoveActionRuleRequest {
        /// <summary>
        /// Names the rule to delete by the RuleID that AddActionRule returned or that
        /// GetActionRules lists.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.axis.com/vapix/ws/action1", Order=0)]
        public string RuleID;
    }
    [System.ServiceModel.MessageContractAttribute(WrapperName="RemoveActionRuleResponse", WrapperNamespace="http://www.axis.com/vapix/ws/action1", IsWrapped=true)]
    public partial class RemoveActionRuleResponse {
    }

    public partial class ActionClient : System.ServiceModel.ClientBase<Action> {
        /// <summary>
        /// The caller supplies binding and address; ActionClient exposes only these six operations
        /// and turns each one's plain arguments into its message contract.
        /// </summary>
        public ActionClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : base(binding, remoteAddress) { }
        /// <summary>
        /// Wraps the argument in an AddActionConfigurationRequest, sends it, and unwraps the reply
        /// to its ConfigurationID, so callers never see the message types.
        /// </summary>
        public string AddActionConfiguration(NewActionConfiguration NewActionConfiguration) { var r = Channel.AddActionConfiguration(new AddActionConfigurationRequest { NewActionConfiguration = NewActionConfiguration }); return r.ConfigurationID; }
        /// <summary>
        /// The empty reply is discarded; the method returns once the device answers, and a fault
        /// surfaces as an exception.
        /// </summary>
        public void RemoveActionConfiguration(string ConfigurationID) { var r = Channel.RemoveActionConfiguration(new RemoveActionConfigurationRequest { ConfigurationID = ConfigurationID }); }
        /// <summary>
        /// Sends an empty request and returns the ActionConfigurations array exactly as it was
        /// deserialized.
        /// </summary>
        public ActionConfiguration[] GetActionConfigurations() { var r = Channel.GetActionConfigurations(new GetActionConfigurationsRequest {  }); return r.ActionConfigurations; }
        /// <summary>
        /// Same wrap-and-unwrap pattern as AddActionConfiguration, here returning the RuleID the
        /// device assigns.
        /// </summary>
        public string AddActionRule(NewActionRule NewActionRule) { var r = Channel.AddActionRule(new AddActionRuleRequest { NewActionRule = NewActionRule }); return r.RuleID; }
        /// <summary>
        /// Sends an empty request and returns the deserialized ActionRules array.
        /// </summary>
        public ActionRule[] GetActionRules() { var r = Channel.GetActionRules(new GetActionRulesRequest {  }); return r.ActionRules; }
        /// <summary>
        /// Sends the RuleID and ignores the empty reply; only a fault tells the caller that removal
        /// failed.
        /// </summary>
        public void RemoveActionRule(string RuleID) { var r = Channel.RemoveActionRule(new RemoveActionRuleRequest { RuleID = RuleID }); }
    }
}
