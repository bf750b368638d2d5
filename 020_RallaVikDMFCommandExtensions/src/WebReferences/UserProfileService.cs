#pragma warning disable 1591

namespace RallaVik.DMF.CommandExtensions.SPUserProfileService {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using RallaVik.DMF.Interop;

    // Proxy of SharePoint's userprofileservice.asmx (document style, literal, wrapped parameters): reading a profile only.
    [WebServiceBinding(Name = "UserProfileServiceSoap", Namespace = Ns)]
    public partial class UserProfileService : mvSoapHttpClientProtocol {
        internal const string Ns = "http://microsoft.com/webservices/SharePointPortalServer/UserProfileService";

        [SoapDocumentMethod(Ns + "/GetUserProfileByName", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public PropertyData[] GetUserProfileByName(string AccountName) =>
            (PropertyData[])this.Invoke("GetUserProfileByName", new object[] { AccountName })[0];
    }

    [XmlType(Namespace = UserProfileService.Ns)]
    public partial class PropertyData {
        public string Name { get; set; }
        public ValueData[] Values { get; set; }
    }

    [XmlType(Namespace = UserProfileService.Ns)]
    public partial class ValueData {
        public object Value { get; set; }
    }
}
