#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.Core.ListsData {
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="StsAdapterSoap", Namespace="http://schemas.microsoft.com/sharepoint/dsp")]
    public partial class StsAdapter : RallaVik.SharePoint.WebServices.Core.mvSoapHttpClientProtocol {
        
        public StsAdapter() {
            this.Url = global::RallaVik.SharePoint.WebServices.Core.Properties.Settings.Default.RallaVik_SharePoint_WebServices_Core_ListsData_StsAdapter;
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/dsp/queryRequest", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Bare)]
        [return: System.Xml.Serialization.XmlElementAttribute("queryResponse", Namespace="http://schemas.microsoft.com/sharepoint/dsp")]
        public System.Xml.XmlNode Query([System.Xml.Serialization.XmlElementAttribute(Namespace="http://schemas.microsoft.com/sharepoint/dsp")] QueryRequest queryRequest) {
            object[] results = this.Invoke("Query", new object[] {
                        queryRequest});
            return ((System.Xml.XmlNode)(results[0]));
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.microsoft.com/sharepoint/dsp")]
    public partial class QueryRequest {
        public System.Xml.XmlElement dsQuery { get; set; }
    }
}
