#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.Core.SocialData {
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="SocialDataServiceSoap", Namespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService")]
    public partial class SocialDataService : RallaVik.SharePoint.WebServices.Core.mvSoapHttpClientProtocol {
        
        public SocialDataService() {
            this.Url = global::RallaVik.SharePoint.WebServices.Core.Properties.Settings.Default.RallaVik_SharePoint_WebServices_Core_SocialData_SocialDataService;
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://microsoft.com/webservices/SharePointPortalServer/SocialDataService/GetRatingAverageOnUrl", RequestNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", ResponseNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public SocialRatingAverageDetail GetRatingAverageOnUrl(string url) {
            object[] results = this.Invoke("GetRatingAverageOnUrl", new object[] {
                        url});
            return ((SocialRatingAverageDetail)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://microsoft.com/webservices/SharePointPortalServer/SocialDataService/GetRatingOfUserOnUrl", RequestNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", ResponseNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public SocialRatingDetail GetRatingOfUserOnUrl(string accountName, string url) {
            object[] results = this.Invoke("GetRatingOfUserOnUrl", new object[] {
                        accountName,
                        url});
            return ((SocialRatingDetail)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://microsoft.com/webservices/SharePointPortalServer/SocialDataService/GetRatingsOfUser", RequestNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", ResponseNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public SocialRatingDetail[] GetRatingsOfUser(string accountName) {
            object[] results = this.Invoke("GetRatingsOfUser", new object[] {
                        accountName});
            return ((SocialRatingDetail[])(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://microsoft.com/webservices/SharePointPortalServer/SocialDataService/SetRating", RequestNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", ResponseNamespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.DateTime SetRating(string url, int rating, string title, FeedbackData analysisDataEntry) {
            object[] results = this.Invoke("SetRating", new object[] {
                        url,
                        rating,
                        title,
                        analysisDataEntry});
            return ((System.DateTime)(results[0]));
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService")]
    public partial class SocialRatingAverageDetail {
        public string Url { get; set; }
        public float Average { get; set; }
        public long Count { get; set; }
        public int CurrentUserRating { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService")]
    public partial class SocialRatingDetail {
        public string Url { get; set; }
        public string Owner { get; set; }
        public System.DateTime LastModifiedTime { get; set; }
        public string Title { get; set; }
        public int Rating { get; set; }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://microsoft.com/webservices/SharePointPortalServer/SocialDataService")]
    public partial class FeedbackData {
        public int FeedbackAnswerNumericEquivalent { get; set; }
        public string FeedbackAnswerText { get; set; }
        public string RatedAssetTitle { get; set; }
    }
}
