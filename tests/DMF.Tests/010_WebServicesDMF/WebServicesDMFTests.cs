using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using DMF.Tests.WebServicesCore;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.DMF.EDLS;
using Xunit;

namespace DMF.Tests.WebServicesDMF
{
    public class WebServicesDMFTests
    {
        private const string DmfNs = "http://www.rallavik.com.au/DMF/MessageServer";

        private sealed class Dmf : DMFService
        {
            public Dmf(string serverPath) : base(serverPath, new NetworkCredential("user", "secret", "DOMAIN")) { }
        }

        private static string Soap(string ns, string method, string content) =>
            "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
            $"<{method}Response xmlns=\"{ns}\">{content}</{method}Response></soap:Body></soap:Envelope>";

        /// <summary>Answers the named SOAP action on the given path; every other request gets a plain page.</summary>
        private static LoopbackServer Server(string path, string action, Action<HttpListenerResponse> answer, ConcurrentQueue<string> calls) =>
            new LoopbackServer(context =>
            {
                string soapAction = (context.Request.Headers["SOAPAction"] ?? "").Trim('"');
                if (context.Request.Url.AbsolutePath == path && soapAction.EndsWith("/" + action))
                {
                    calls.Enqueue(soapAction + " " + new StreamReader(context.Request.InputStream).ReadToEnd());
                    answer(context.Response);
                }
                else
                {
                    LoopbackServer.Write(context.Response, "text/html", "<html />");
                }
            });

        [Fact]
        public void GetDocumentPreviewXPSPaged_SendsTheArgumentsAndReturnsThePageAndTheCount()
        {
            var calls = new ConcurrentQueue<string>();
            using (var server = Server("/_vti_bin/lornelorservice.asmx", "GetDocumentPreviewXPSPaged", response =>
                LoopbackServer.Write(response, "text/xml", Soap(DmfNs, "GetDocumentPreviewXPSPaged",
                    "<GetDocumentPreviewXPSPagedResult>AQID</GetDocumentPreviewXPSPagedResult><pages>3</pages>")), calls))
            {
                byte[] page = new Dmf(server.Url).GetDocumentPreviewXPSPaged(server.Url + "/sites/a", "Shared Documents", "a.docx", 2, out int pages);

                Assert.Equal(new byte[] { 1, 2, 3 }, page);
                Assert.Equal(3, pages);
                string call = Assert.Single(calls);
                Assert.StartsWith(DmfNs + "/GetDocumentPreviewXPSPaged ", call);
                var request = XDocument.Parse(call.Substring(call.IndexOf(' ') + 1)).Descendants(XName.Get("GetDocumentPreviewXPSPaged", DmfNs)).Single();
                Assert.Equal(new[] { server.Url + "/sites/a", "Shared Documents", "a.docx", "2" }, request.Elements().Select(e => e.Value));
            }
        }

        [Fact]
        public void AFaultFromTheServer_BecomesAnExceptionCarryingItsText()
        {
            var calls = new ConcurrentQueue<string>();
            using (var server = Server("/_vti_bin/lornelorservice.asmx", "GetListItem", response =>
            {
                response.StatusCode = 500;
                LoopbackServer.Write(response, "text/xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                    "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>List 'Missing' does not exist.</faultstring></soap:Fault></soap:Body></soap:Envelope>");
            }, calls))
            {
                var ex = Assert.ThrowsAny<Exception>(() => new Dmf(server.Url).GetListItem("web", "Missing", "1"));

                Assert.Contains("List 'Missing' does not exist.", ex.Message);
                Assert.Single(calls);
            }
        }

        [Fact]
        public void EdlsGetFileOrFolderPermissions_ReadsThePrincipalsAndTheirLevels()
        {
            const string ns = "http://www.rallavik.com.au/EdlsService";
            var calls = new ConcurrentQueue<string>();
            using (var server = Server("/_layouts/rallavik.edls.service.asmx", "GetFileOrFolderPermissions", response =>
                LoopbackServer.Write(response, "text/xml", Soap(ns, "GetFileOrFolderPermissions",
                    "<GetFileOrFolderPermissionsResult><Url>doc</Url><InheritsPermissions>false</InheritsPermissions><Items>" +
                    "<PrincipalPermission><Id>7</Id><Name>Ann</Name><LoginName>i:ann</LoginName><Type>User</Type>" +
                    "<Levels><PermissionLevel><Id>1073741827</Id><Name>Contribute</Name></PermissionLevel></Levels></PrincipalPermission>" +
                    "</Items></GetFileOrFolderPermissionsResult>")), calls))
            {
                WindowsAuthentication.SaveCredentials(server.Url, new NetworkCredential("user", "secret", "DOMAIN"));
                PrincipalPermissionCollection permissions = new RallaVik.SharePoint.WebServices.DMF.EdlsService(server.Url).GetFileOrFolderPermissions(server.Url + "/sites/a/doc.docx");

                Assert.False(permissions.InheritsPermissions);
                PrincipalPermission ann = Assert.Single(permissions.Items);
                Assert.Equal((7, "i:ann", PrincipalType.User), (ann.Id, ann.LoginName, ann.Type));
                Assert.Equal("Contribute", Assert.Single(ann.Levels).Name);
                Assert.Contains("<url>" + server.Url + "/sites/a/doc.docx</url>", Assert.Single(calls));
            }
        }
    }
}
