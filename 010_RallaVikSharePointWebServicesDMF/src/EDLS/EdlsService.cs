#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.EDLS {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using RallaVik.SharePoint.WebServices.Core;

    // Proxy of the EDLS (document level security) service: document style, literal, wrapped parameters.
    [WebServiceBinding(Name = "EdlsServiceSoap", Namespace = Ns)]
    public partial class EdlsService : mvSoapHttpClientProtocol {
        internal const string Ns = "http://www.rallavik.com.au/EdlsService";

        public EdlsService() {
            this.Url = global::RallaVik.SharePoint.WebServices.DMF.Properties.Settings.Default.RallaVik_SharePoint_WebServices_DMF_EDLS_EdlsService;
        }

        [SoapDocumentMethod(Ns + "/GetStatus", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public ServerStatusInfo GetStatus() => (ServerStatusInfo)this.Invoke("GetStatus", new object[0])[0];

        [SoapDocumentMethod(Ns + "/GetFileOrFolderPermissions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public PrincipalPermissionCollection GetFileOrFolderPermissions(string url) => (PrincipalPermissionCollection)this.Invoke("GetFileOrFolderPermissions", new object[] { url })[0];

        [SoapDocumentMethod(Ns + "/SetFilePermissions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void SetFilePermissions(PrincipalPermissionCollection permissions) => this.Invoke("SetFilePermissions", new object[] { permissions });

        [SoapDocumentMethod(Ns + "/SetFilePermissionsInheritance", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void SetFilePermissionsInheritance(string url, bool inherit) => this.Invoke("SetFilePermissionsInheritance", new object[] { url, inherit });

        [SoapDocumentMethod(Ns + "/SetFolderPermissions", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void SetFolderPermissions(PrincipalPermissionCollection permissions) => this.Invoke("SetFolderPermissions", new object[] { permissions });

        [SoapDocumentMethod(Ns + "/SetFolderPermissionsInheritance", RequestNamespace = Ns, ResponseNamespace = Ns)]
        public void SetFolderPermissionsInheritance(string url, bool inherit) => this.Invoke("SetFolderPermissionsInheritance", new object[] { url, inherit });
    }

    // The permissions of one file or folder; Url names the item when the set is sent back.
    [XmlType(Namespace = EdlsService.Ns)]
    public partial class PrincipalPermissionCollection {
        public string Url { get; set; }
        public bool InheritsPermissions { get; set; }
        public PrincipalPermission[] Items { get; set; }
    }

    [XmlType(Namespace = EdlsService.Ns)]
    public partial class PrincipalPermission {
        public int Id { get; set; }
        public string Name { get; set; }
        public string LoginName { get; set; }
        public PrincipalType Type { get; set; }
        public PermissionLevel[] Levels { get; set; }
    }

    [XmlType(Namespace = EdlsService.Ns)]
    public partial class PermissionLevel {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    [XmlType(Namespace = EdlsService.Ns)]
    public enum PrincipalType {
        None,
        User,
        DistributionList,
        SecurityGroup,
        SharePointGroup,
    }

    [XmlType(Namespace = EdlsService.Ns)]
    public partial class ServerStatusInfo {
        public string Version { get; set; }
    }
}

#pragma warning restore 1591
