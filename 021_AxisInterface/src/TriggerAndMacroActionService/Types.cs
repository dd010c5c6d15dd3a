// Data types of the TriggerAndMacroActionService proxy that its messages and the controllers use.
namespace AxisInterface.TriggerAndMacroActionService {

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionConfiguration {
        /// <summary>
        /// Carries the same element name as the id that ActionClient.AddActionConfiguration returns
        /// and RemoveActionConfiguration sends.
        /// </summary>
        public string ConfigurationID { get; set; }
        public string Name { get; set; }
        public string TemplateToken { get; set; }
        /// <summary>
        /// Sent as a single nested Parameters element.
        /// </summary>
        public ActionParameters Parameters { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionConfigurationIsInUseFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionConfigurationNotFoundFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionParameter {
        /// <summary>
        /// A plain Name and Value string pair.
        /// </summary>
        public string Name { get; set; }
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionRule {
        /// <summary>
        /// RuleID appears here but not on NewActionRule, so the id of a new rule comes only from
        /// the AddActionRule reply.
        /// </summary>
        public string RuleID { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// A bool, so a rule read without the element, or built without setting it, is false.
        /// </summary>
        public bool Enabled { get; set; }
        /// <summary>
        /// A string reference to an action rather than an embedded configuration.
        /// </summary>
        public string PrimaryAction { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionRuleNotFoundFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class ActionTemplateParameter {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class FilterType {
        /// <summary>
        /// The filter content stays as raw XmlElement nodes that callers must build themselves; the
        /// type itself does no parsing.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Any")]
        public System.Xml.XmlElement[] Any { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InsufficientActivationRuleFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InvalidActionConfigurationFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InvalidActivationTimeoutFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InvalidConditionFilterFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InvalidFilterFaultType {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InvalidMessageContentExpressionFaultType {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class InvalidTopicExpressionFaultType {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class NewActionRule {
        /// <summary>
        /// NewActionRule has no RuleID: the device assigns one and AddActionRule returns it.
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Left unset, the new rule is sent with Enabled false.
        /// </summary>
        public bool Enabled { get; set; }
        public string PrimaryAction { get; set; }
        /// <summary>
        /// Exactly one StartEvent filter, while Conditions may repeat.
        /// </summary>
        public FilterType StartEvent { get; set; }
        /// <summary>
        /// Written as flat, repeated Conditions elements with no wrapping element; a null array
        /// sends none.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Conditions")]
        public FilterType[] Conditions { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class RecipientConfigurationNotFoundFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class RecipientTemplateNotFoundFault {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/action1")]
    public partial class TopicExpressionDialectUnknownFaultType {
    }

}
