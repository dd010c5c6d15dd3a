using System;
using System.Diagnostics;
using System.Xml.Serialization;
using System.Web.Services;
using System.ComponentModel;
using System.Web.Services.Protocols;
using System.Threading;
using System.Web.Services.Description;

namespace SecurityLib.Proxy.Internal.Security
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4927")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name = "SecuritySoap", Namespace = "http://webservices.ixtano.com/SeerWS/Internal/Security")]
    public class Security : Seer.BaseLibCS.Communication.SeerSocketClientProtocol
    {
        private System.Threading.SendOrPostCallback GetTokenOperationCompleted;

        private System.Threading.SendOrPostCallback NotePrincipalChangeOperationCompleted;

        private System.Threading.SendOrPostCallback NoteResourceChangeOperationCompleted;

        private System.Threading.SendOrPostCallback NotifyClientsOfLegacySecurityChangeOperationCompleted;

        private System.Threading.SendOrPostCallback NoteTokensInvalidOperationCompleted;

        private System.Threading.SendOrPostCallback NoteActiveProfileChangeOperationCompleted;

        private bool useDefaultCredentialsSetExplicitly;

        /// <remarks/>
        public Security()
        {
            this.Url = global::SecurityLib.Properties.Settings.Default.SecurityLib_SecurityWS_Security;
            if ((this.IsLocalFileSystemWebService(this.Url) == true))
            {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else
            {
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }

        /// <remarks/>
        public new string Url
        {
            get
            {
                return base.Url;
            }
            set
            {
                if ((((this.IsLocalFileSystemWebService(base.Url) == true)
                            && (this.useDefaultCredentialsSetExplicitly == false))
                            && (this.IsLocalFileSystemWebService(value) == false)))
                {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }

        /// <remarks/>
        public new bool UseDefaultCredentials
        {
            get
            {
                return base.UseDefaultCredentials;
            }
            set
            {
                base.UseDefaultCredentials = value;
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }

        /// <remarks/>
        public event GetTokenCompletedEventHandler GetTokenCompleted;

        /// <remarks/>
        public event NotePrincipalChangeCompletedEventHandler NotePrincipalChangeCompleted;

        /// <remarks/>
        public event NoteResourceChangeCompletedEventHandler NoteResourceChangeCompleted;

        /// <remarks/>
        public event NotifyClientsOfLegacySecurityChangeCompletedEventHandler NotifyClientsOfLegacySecurityChangeCompleted;

        /// <remarks/>
        public event NoteTokensInvalidCompletedEventHandler NoteTokensInvalidCompleted;

        /// <remarks/>
        public event NoteActiveProfileChangeCompletedEventHandler NoteActiveProfileChangeCompleted;

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Internal/Security/GetToken", RequestNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", ResponseNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public SerializedToken GetToken(System.Guid tokenId)
        {
            object[] results = this.Invoke("GetToken", new object[] {
                        tokenId});
            return ((SerializedToken)(results[0]));
        }

        /// <remarks/>
        public System.IAsyncResult BeginGetToken(System.Guid tokenId, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("GetToken", new object[] {
                        tokenId}, callback, asyncState);
        }

        /// <remarks/>
        public SerializedToken EndGetToken(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((SerializedToken)(results[0]));
        }

        /// <remarks/>
        public void GetTokenAsync(System.Guid tokenId)
        {
            this.GetTokenAsync(tokenId, null);
        }

        /// <remarks/>
        public void GetTokenAsync(System.Guid tokenId, object userState)
        {
            if ((this.GetTokenOperationCompleted == null))
            {
                this.GetTokenOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetTokenOperationCompleted);
            }
            this.InvokeAsync("GetToken", new object[] {
                        tokenId}, this.GetTokenOperationCompleted, userState);
        }

        private void OnGetTokenOperationCompleted(object arg)
        {
            if ((this.GetTokenCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetTokenCompleted(this, new GetTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Internal/Security/NotePrincipalChange", RequestNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", ResponseNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void NotePrincipalChange(System.Guid[] principalIds)
        {
            this.Invoke("NotePrincipalChange", new object[] {
                        principalIds});
        }

        /// <remarks/>
        public System.IAsyncResult BeginNotePrincipalChange(System.Guid[] principalIds, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("NotePrincipalChange", new object[] {
                        principalIds}, callback, asyncState);
        }

        /// <remarks/>
        public void EndNotePrincipalChange(System.IAsyncResult asyncResult)
        {
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void NotePrincipalChangeAsync(System.Guid[] principalIds)
        {
            this.NotePrincipalChangeAsync(principalIds, null);
        }

        /// <remarks/>
        public void NotePrincipalChangeAsync(System.Guid[] principalIds, object userState)
        {
            if ((this.NotePrincipalChangeOperationCompleted == null))
            {
                this.NotePrincipalChangeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnNotePrincipalChangeOperationCompleted);
            }
            this.InvokeAsync("NotePrincipalChange", new object[] {
                        principalIds}, this.NotePrincipalChangeOperationCompleted, userState);
        }

        private void OnNotePrincipalChangeOperationCompleted(object arg)
        {
            if ((this.NotePrincipalChangeCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.NotePrincipalChangeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Internal/Security/NoteResourceChange", RequestNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", ResponseNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void NoteResourceChange(System.Guid[] resourceIds)
        {
            this.Invoke("NoteResourceChange", new object[] {
                        resourceIds});
        }

        /// <remarks/>
        public System.IAsyncResult BeginNoteResourceChange(System.Guid[] resourceIds, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("NoteResourceChange", new object[] {
                        resourceIds}, callback, asyncState);
        }

        /// <remarks/>
        public void EndNoteResourceChange(System.IAsyncResult asyncResult)
        {
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void NoteResourceChangeAsync(System.Guid[] resourceIds)
        {
            this.NoteResourceChangeAsync(resourceIds, null);
        }

        /// <remarks/>
        public void NoteResourceChangeAsync(System.Guid[] resourceIds, object userState)
        {
            if ((this.NoteResourceChangeOperationCompleted == null))
            {
                this.NoteResourceChangeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnNoteResourceChangeOperationCompleted);
            }
            this.InvokeAsync("NoteResourceChange", new object[] {
                        resourceIds}, this.NoteResourceChangeOperationCompleted, userState);
        }

        private void OnNoteResourceChangeOperationCompleted(object arg)
        {
            if ((this.NoteResourceChangeCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.NoteResourceChangeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Internal/Security/NotifyClientsOfLegacySecurityChange", RequestNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", ResponseNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void NotifyClientsOfLegacySecurityChange(System.Guid securityID, string XML)
        {
            this.Invoke("NotifyClientsOfLegacySecurityChange", new object[] {
                        securityID,
                        XML});
        }

        /// <remarks/>
        public System.IAsyncResult BeginNotifyClientsOfLegacySecurityChange(System.Guid securityID, string XML, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("NotifyClientsOfLegacySecurityChange", new object[] {
                        securityID,
                        XML}, callback, asyncState);
        }

        /// <remarks/>
        public void EndNotifyClientsOfLegacySecurityChange(System.IAsyncResult asyncResult)
        {
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void NotifyClientsOfLegacySecurityChangeAsync(System.Guid securityID, string XML)
        {
            this.NotifyClientsOfLegacySecurityChangeAsync(securityID, XML, null);
        }

        /// <remarks/>
        public void NotifyClientsOfLegacySecurityChangeAsync(System.Guid securityID, string XML, object userState)
        {
            if ((this.NotifyClientsOfLegacySecurityChangeOperationCompleted == null))
            {
                this.NotifyClientsOfLegacySecurityChangeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnNotifyClientsOfLegacySecurityChangeOperationCompleted);
            }
            this.InvokeAsync("NotifyClientsOfLegacySecurityChange", new object[] {
                        securityID,
                        XML}, this.NotifyClientsOfLegacySecurityChangeOperationCompleted, userState);
        }

        private void OnNotifyClientsOfLegacySecurityChangeOperationCompleted(object arg)
        {
            if ((this.NotifyClientsOfLegacySecurityChangeCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.NotifyClientsOfLegacySecurityChangeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Internal/Security/NoteTokensInvalid", RequestNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", ResponseNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void NoteTokensInvalid(System.Guid[] tokenIds)
        {
            this.Invoke("NoteTokensInvalid", new object[] {
                        tokenIds});
        }

        /// <remarks/>
        public System.IAsyncResult BeginNoteTokensInvalid(System.Guid[] tokenIds, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("NoteTokensInvalid", new object[] {
                        tokenIds}, callback, asyncState);
        }

        /// <remarks/>
        public void EndNoteTokensInvalid(System.IAsyncResult asyncResult)
        {
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void NoteTokensInvalidAsync(System.Guid[] tokenIds)
        {
            this.NoteTokensInvalidAsync(tokenIds, null);
        }

        /// <remarks/>
        public void NoteTokensInvalidAsync(System.Guid[] tokenIds, object userState)
        {
            if ((this.NoteTokensInvalidOperationCompleted == null))
            {
                this.NoteTokensInvalidOperationCompleted = new System.Threading.SendOrPostCallback(this.OnNoteTokensInvalidOperationCompleted);
            }
            this.InvokeAsync("NoteTokensInvalid", new object[] {
                        tokenIds}, this.NoteTokensInvalidOperationCompleted, userState);
        }

        private void OnNoteTokensInvalidOperationCompleted(object arg)
        {
            if ((this.NoteTokensInvalidCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.NoteTokensInvalidCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Internal/Security/NoteActiveProfileChange", RequestNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", ResponseNamespace = "http://webservices.ixtano.com/SeerWS/Internal/Security", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void NoteActiveProfileChange(int profileId)
        {
            this.Invoke("NoteActiveProfileChange", new object[] {
                        profileId});
        }

        /// <remarks/>
        public System.IAsyncResult BeginNoteActiveProfileChange(int profileId, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("NoteActiveProfileChange", new object[] {
                        profileId}, callback, asyncState);
        }

        /// <remarks/>
        public void EndNoteActiveProfileChange(System.IAsyncResult asyncResult)
        {
            this.EndInvoke(asyncResult);
        }

        /// <remarks/>
        public void NoteActiveProfileChangeAsync(int profileId)
        {
            this.NoteActiveProfileChangeAsync(profileId, null);
        }

        /// <remarks/>
        public void NoteActiveProfileChangeAsync(int profileId, object userState)
        {
            if ((this.NoteActiveProfileChangeOperationCompleted == null))
            {
                this.NoteActiveProfileChangeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnNoteActiveProfileChangeOperationCompleted);
            }
            this.InvokeAsync("NoteActiveProfileChange", new object[] {
                        profileId}, this.NoteActiveProfileChangeOperationCompleted, userState);
        }

        private void OnNoteActiveProfileChangeOperationCompleted(object arg)
        {
            if ((this.NoteActiveProfileChangeCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.NoteActiveProfileChangeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        public new void CancelAsync(object userState)
        {
            base.CancelAsync(userState);
        }

        private bool IsLocalFileSystemWebService(string url)
        {
            if (((url == null)
                        || (url == string.Empty)))
            {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            if (((wsUri.Port >= 1024)
                        && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0)))
            {
                return true;
            }
            return false;
        }
    }
}
