namespace DalleMex.AssaAbloyManagementInterface8
{
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="getSupportedCredentialFormats", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public class getSupportedCredentialFormats
    {

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string accessPointTypeId;

        public getSupportedCredentialFormats()
        {
        }

        public getSupportedCredentialFormats(string accessPointTypeId)
        {
            this.accessPointTypeId = accessPointTypeId;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="getSupportedCredentialFormatsResponse", WrapperNamespace="http://xml.assaabloy.com/dsr/2.0", IsWrapped=true)]
    public class getSupportedCredentialFormatsResponse
    {

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", Order=0)]
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [System.Xml.Serialization.XmlArrayItemAttribute("credentialFormatList", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public AssaAbloyAccessControlInterface8.CredentialFormat[] @return;

        public getSupportedCredentialFormatsResponse()
        {
        }

        public getSupportedCredentialFormatsResponse(AssaAbloyAccessControlInterface8.CredentialFormat[] @return)
        {
            this.@return = @return;
        }
    }
}
