namespace SecurityLib.Proxy.Security
{
	using System.Diagnostics;
	using System.Web.Services;
	using System.ComponentModel;
	using System.Web.Services.Protocols;
    using System;

	
	/// <remarks/>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Web.Services.WebServiceBindingAttribute(Name="SecuritySoap", Namespace="http://webservices.ixtano.com/SeerWS/Security")]
    public class Security : Seer.BaseLibCS.Communication.SeerSocketClientProtocol
	{
		
		private System.Threading.SendOrPostCallback MakeClaimsOperationCompleted;
		
		private System.Threading.SendOrPostCallback GetSerializedTokenOperationCompleted;
		
		private System.Threading.SendOrPostCallback GetUserSerializedTokenOperationCompleted;
		
		private bool useDefaultCredentialsSetExplicitly;
		
		/// <remarks/>
		public Security() {
			this.Url = global::SecurityLib.Properties.Settings.Default.SecurityLib_Proxy_Security_Security;
            if (this.IsLocalFileSystemWebService(this.Url))
            {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else
            {
                this.useDefaultCredentialsSetExplicitly = true;
            }
		}

		// To avoid causing other clients to fail, only switch to UseDefaultCredentials=false when the users uses
		// the Url property to set a file system path on a loopback adapter.  Web Services invoked this way
		// fail because they use the current user's transient credentials, per MSDN.

		/// <remarks/>
		public new string Url {
			get {
                return base.Url;
			}
			set {
				if (this.IsLocalFileSystemWebService(base.Url) && 
                    !this.useDefaultCredentialsSetExplicitly && 
                    !this.IsLocalFileSystemWebService(value))
                {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
			}
		}

		public new bool UseDefaultCredentials {
			get {
				return base.UseDefaultCredentials;
			}
			set {
				base.UseDefaultCredentials = value;
				this.useDefaultCredentialsSetExplicitly = true;
			}
		}
		
		/// <remarks/>
		public event MakeClaimsCompletedEventHandler MakeClaimsCompleted;
		
		/// <remarks/>
		public event GetSerializedTokenCompletedEventHandler GetSerializedTokenCompleted;
		
		/// <remarks/>
		public event GetUserSerializedTokenCompletedEventHandler GetUserSerializedTokenCompleted;
		
		/// <remarks/>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Security/MakeClaims", RequestNamespace="http://webservices.ixtano.com/SeerWS/Security", ResponseNamespace="http://webservices.ixtano.com/SeerWS/Security", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public void MakeClaims(SecurityClaimDS.ClaimTableDataTable claimTable) {
			this.Invoke("MakeClaims", new object[] {
						claimTable});
		}
		
		/// <remarks/>
		public System.IAsyncResult BeginMakeClaims(SecurityClaimDS.ClaimTableDataTable claimTable, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("MakeClaims", new object[] {
						claimTable}, callback, asyncState);
		}
		
		/// <remarks/>
		public void EndMakeClaims(System.IAsyncResult asyncResult) {
			this.EndInvoke(asyncResult);
		}
		
		/// <remarks/>
		public void MakeClaimsAsync(SecurityClaimDS.ClaimTableDataTable claimTable) {
			this.MakeClaimsAsync(claimTable, null);
		}
		
		/// <remarks/>
		public void MakeClaimsAsync(SecurityClaimDS.ClaimTableDataTable claimTable, object userState) {
			if ((this.MakeClaimsOperationCompleted == null)) {
				this.MakeClaimsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnMakeClaimsOperationCompleted);
			}
			this.InvokeAsync("MakeClaims", new object[] {
						claimTable}, this.MakeClaimsOperationCompleted, userState);
		}
		
		private void OnMakeClaimsOperationCompleted(object arg) {
			if ((this.MakeClaimsCompleted != null)) {
				System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
				this.MakeClaimsCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
			}
		}
		
		/// <remarks/>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Security/GetSerializedToken", RequestNamespace="http://webservices.ixtano.com/SeerWS/Security", ResponseNamespace="http://webservices.ixtano.com/SeerWS/Security", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public SerializedToken GetSerializedToken() {
			object[] results = this.Invoke("GetSerializedToken", new object[0]);
			return ((SerializedToken)(results[0]));
		}
		
		/// <remarks/>
		public System.IAsyncResult BeginGetSerializedToken(System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("GetSerializedToken", new object[0], callback, asyncState);
		}
		
		/// <remarks/>
		public SerializedToken EndGetSerializedToken(System.IAsyncResult asyncResult) {
			object[] results = this.EndInvoke(asyncResult);
			return ((SerializedToken)(results[0]));
		}
		
		/// <remarks/>
		public void GetSerializedTokenAsync() {
			this.GetSerializedTokenAsync(null);
		}
		
		/// <remarks/>
		public void GetSerializedTokenAsync(object userState) {
			if ((this.GetSerializedTokenOperationCompleted == null)) {
				this.GetSerializedTokenOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSerializedTokenOperationCompleted);
			}
			this.InvokeAsync("GetSerializedToken", new object[0], this.GetSerializedTokenOperationCompleted, userState);
		}
		
		private void OnGetSerializedTokenOperationCompleted(object arg) {
			if ((this.GetSerializedTokenCompleted != null)) {
				System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
				this.GetSerializedTokenCompleted(this, new GetSerializedTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
			}
		}
		
		/// <remarks/>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.ixtano.com/SeerWS/Security/GetUserSerializedToken", RequestNamespace="http://webservices.ixtano.com/SeerWS/Security", ResponseNamespace="http://webservices.ixtano.com/SeerWS/Security", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public SerializedToken GetUserSerializedToken(string username) {
			object[] results = this.Invoke("GetUserSerializedToken", new object[] {
						username});
			return ((SerializedToken)(results[0]));
		}
		
		/// <remarks/>
		public System.IAsyncResult BeginGetUserSerializedToken(string username, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("GetUserSerializedToken", new object[] {
						username}, callback, asyncState);
		}
		
		/// <remarks/>
		public SerializedToken EndGetUserSerializedToken(System.IAsyncResult asyncResult) {
			object[] results = this.EndInvoke(asyncResult);
			return ((SerializedToken)(results[0]));
		}
		
		/// <remarks/>
		public void GetUserSerializedTokenAsync(string username) {
			this.GetUserSerializedTokenAsync(username, null);
		}
		
		/// <remarks/>
		public void GetUserSerializedTokenAsync(string username, object userState) {
			if ((this.GetUserSerializedTokenOperationCompleted == null)) {
				this.GetUserSerializedTokenOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetUserSerializedTokenOperationCompleted);
			}
			this.InvokeAsync("GetUserSerializedToken", new object[] {
						username}, this.GetUserSerializedTokenOperationCompleted, userState);
		}
		
		private void OnGetUserSerializedTokenOperationCompleted(object arg) {
			if ((this.GetUserSerializedTokenCompleted != null)) {
				System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
				this.GetUserSerializedTokenCompleted(this, new GetUserSerializedTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
			}
		}
		
		/// <remarks/>
		public new void CancelAsync(object userState) {
			base.CancelAsync(userState);
		}

        private bool IsLocalFileSystemWebService(string url)
        {
            if (url == null || url == string.Empty) {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            if (wsUri.Port >= 1024 && string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0) {
                return true;
            }
            return false;
        }
	}
}
