#pragma warning disable 1591

namespace RallaVik.DMF.CommandExtensions.SPPeopleService {
    using System;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using RallaVik.DMF.Interop;

    // Proxy of SharePoint's people.asmx (document style, literal, wrapped parameters): resolving principals only.
    [WebServiceBinding(Name = "PeopleSoap", Namespace = Ns)]
    public partial class People : mvSoapHttpClientProtocol {
        internal const string Ns = "http://schemas.microsoft.com/sharepoint/soap/";

        [SoapDocumentMethod(Ns + "ResolvePrincipals", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public PrincipalInfo[] ResolvePrincipals(string[] principalKeys, SPPrincipalType principalType, bool addToUserInfoList) =>
            (PrincipalInfo[])this.Invoke("ResolvePrincipals", new object[] { principalKeys, principalType, addToUserInfoList })[0];
    }

    [XmlType(Namespace = People.Ns)]
    public partial class PrincipalInfo {
        public string AccountName { get; set; }
        public int UserInfoID { get; set; }
        public string DisplayName { get; set; }
        public string Email { get; set; }
        public string Department { get; set; }
        public string Title { get; set; }
        public bool IsResolved { get; set; }
        public SPPrincipalType PrincipalType { get; set; }
    }

    [Flags]
    [XmlType(Namespace = People.Ns)]
    public enum SPPrincipalType {
        None = 0,
        User = 1,
        DistributionList = 2,
        SecurityGroup = 4,
        SharePointGroup = 8,
        All = 15,
    }
}
