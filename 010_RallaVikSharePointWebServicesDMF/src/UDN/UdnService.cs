using RallaVik.SharePoint.WebServices.Core;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace RallaVik.SharePoint.WebServices.DMF.UDN {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="UdnServiceSoap", Namespace="http://www.udnvendor.example/UdnService")]
    public class UdnService : mvSoapHttpClientProtocol {

        private System.Threading.SendOrPostCallback EnsureLocationForDocumentIdOperationCompleted;

        private System.Threading.SendOrPostCallback UpdateLocationForIdOperationCompleted;

        private System.Threading.SendOrPostCallback GetInfoOperationCompleted;

        private System.Threading.SendOrPostCallback GetVersionOperationCompleted;

        private bool useDefaultCredentialsSetExplicitly;

        public UdnService()
        {
            this.Url = global::RallaVik.SharePoint.WebServices.DMF.Properties.Settings.Default.RallaVik_SharePoint_WebServices_DMF_UDN_UdnService;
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
        
        public new string Url {
            get {
                return base.Url;
            }
            set {
                if ((((this.IsLocalFileSystemWebService(base.Url) == true) 
                            && (this.useDefaultCredentialsSetExplicitly == false)) 
                            && (this.IsLocalFileSystemWebService(value) == false))) {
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
        
        public event EnsureLocationForDocumentIdCompletedEventHandler EnsureLocationForDocumentIdCompleted;
        
        public event UpdateLocationForIdCompletedEventHandler UpdateLocationForIdCompleted;
        
        public event GetInfoCompletedEventHandler GetInfoCompleted;
        
        public event GetVersionCompletedEventHandler GetVersionCompleted;
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.udnvendor.example/UdnService/EnsureLocationForDocumentId", RequestNamespace="http://www.udnvendor.example/UdnService", ResponseNamespace="http://www.udnvendor.example/UdnService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void EnsureLocationForDocumentId(string documentId, string oldFileUrl, string newFileUrl) {
            this.Invoke("EnsureLocationForDocumentId", new object[] {
                        documentId,
                        oldFileUrl,
                        newFileUrl});
        }
        
        public void EnsureLocationForDocumentIdAsync(string documentId, string oldFileUrl, string newFileUrl) {
            this.EnsureLocationForDocumentIdAsync(documentId, oldFileUrl, newFileUrl, null);
        }
        
        public void EnsureLocationForDocumentIdAsync(string documentId, string oldFileUrl, string newFileUrl, object userState) {
            if ((this.EnsureLocationForDocumentIdOperationCompleted == null)) {
                this.EnsureLocationForDocumentIdOperationCompleted = new System.Threading.SendOrPostCallback(this.OnEnsureLocationForDocumentIdOperationCompleted);
            }
            this.InvokeAsync("EnsureLocationForDocumentId", new object[] {
                        documentId,
                        oldFileUrl,
                        newFileUrl}, this.EnsureLocationForDocumentIdOperationCompleted, userState);
        }
        
        private void OnEnsureLocationForDocumentIdOperationCompleted(object arg) {
            if ((this.EnsureLocationForDocumentIdCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.EnsureLocationForDocumentIdCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.udnvendor.example/UdnService/UpdateLocationForId", RequestNamespace="http://www.udnvendor.example/UdnService", ResponseNamespace="http://www.udnvendor.example/UdnService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void UpdateLocationForId(string id, string oldserverrelativeurl, string newserverrelativeurl) {
            this.Invoke("UpdateLocationForId", new object[] {
                        id,
                        oldserverrelativeurl,
                        newserverrelativeurl});
        }
        
        public void UpdateLocationForIdAsync(string id, string oldserverrelativeurl, string newserverrelativeurl) {
            this.UpdateLocationForIdAsync(id, oldserverrelativeurl, newserverrelativeurl, null);
        }
        
        public void UpdateLocationForIdAsync(string id, string oldserverrelativeurl, string newserverrelativeurl, object userState) {
            if ((this.UpdateLocationForIdOperationCompleted == null)) {
                this.UpdateLocationForIdOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdateLocationForIdOperationCompleted);
            }
            this.InvokeAsync("UpdateLocationForId", new object[] {
                        id,
                        oldserverrelativeurl,
                        newserverrelativeurl}, this.UpdateLocationForIdOperationCompleted, userState);
        }
        
        private void OnUpdateLocationForIdOperationCompleted(object arg) {
            if ((this.UpdateLocationForIdCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.UpdateLocationForIdCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.udnvendor.example/UdnService/GetInfo", RequestNamespace="http://www.udnvendor.example/UdnService", ResponseNamespace="http://www.udnvendor.example/UdnService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlElement GetInfo(string url) {
            return ((System.Xml.XmlElement)(this.Invoke("GetInfo", new object[] {
                        url})[0]));
        }
        
        public void GetInfoAsync(string url) {
            this.GetInfoAsync(url, null);
        }
        
        public void GetInfoAsync(string url, object userState) {
            if ((this.GetInfoOperationCompleted == null)) {
                this.GetInfoOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetInfoOperationCompleted);
            }
            this.InvokeAsync("GetInfo", new object[] {
                        url}, this.GetInfoOperationCompleted, userState);
        }
        
        private void OnGetInfoOperationCompleted(object arg) {
            if ((this.GetInfoCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetInfoCompleted(this, new GetInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.udnvendor.example/UdnService/GetVersion", RequestNamespace="http://www.udnvendor.example/UdnService", ResponseNamespace="http://www.udnvendor.example/UdnService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetVersion() {
            return ((string)(this.Invoke("GetVersion", new object[0])[0]));
        }
        
        public void GetVersionAsync() {
            this.GetVersionAsync(null);
        }
        
        public void GetVersionAsync(object userState) {
            if ((this.GetVersionOperationCompleted == null)) {
                this.GetVersionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetVersionOperationCompleted);
            }
            this.InvokeAsync("GetVersion", new object[0], this.GetVersionOperationCompleted, userState);
        }
        
        private void OnGetVersionOperationCompleted(object arg) {
            if ((this.GetVersionCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetVersionCompleted(this, new GetVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
        
        private bool IsLocalFileSystemWebService(string url) {
            if (((url == null) 
                        || (url == string.Empty))) {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            if (((wsUri.Port >= 1024) 
                        && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0))) {
                return true;
            }
            return false;
        }
    }
    
}
