using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Xml;
using RallaVik.SharePoint.WebServices.Core;
using Xunit;

namespace DMF.Tests.WebServicesCore
{
    /// <summary>The user's Windows sign-in, as the program's prompt provider gives it.</summary>
    internal sealed class WindowsUser : ICredentialProvider
    {
        public ICookieProvider CookieProvider { get; set; }
        public object GetCredentials(IWebResource resource) => null;
        public ICredentials GetDefaultCredentials(IWebResource resource) => new NetworkCredential("user", "secret", "DOMAIN");
    }

    public class ListsServiceTests
    {
        private sealed class Lists : ListsService
        {
            public Lists(string serverPath) : base(serverPath) { }
        }

        private static string Soap(string method, string result) =>
            "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
            $"<{method}Response xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"><{method}Result>{result}</{method}Result></{method}Response></soap:Body></soap:Envelope>";

        [Fact]
        public void GetListCollection_SignsInAndCallsListsOfTheWebHoldingThePage()
        {
            CredentialProviders.RegisterCredentialPromptProvider(PromptTypes.WindowsPrompt, new WindowsUser());
            var calls = new ConcurrentQueue<string>();
            string webUrl = null;
            using (var server = new LoopbackServer(context =>
            {
                string action = (context.Request.Headers["SOAPAction"] ?? "").Trim('"');
                action = action.Substring(action.LastIndexOf('/') + 1);
                calls.Enqueue(context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath + " " + action);
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                switch (action)
                {
                    case "Mode":
                        LoopbackServer.Write(context.Response, "text/xml", Soap("Mode", "Windows"));
                        break;
                    case "WebUrlFromPageUrl":
                        Assert.Contains("/sites/a/Lists/Tasks", body);
                        LoopbackServer.Write(context.Response, "text/xml", Soap("WebUrlFromPageUrl", webUrl));
                        break;
                    case "GetListCollection":
                        LoopbackServer.Write(context.Response, "text/xml", Soap("GetListCollection",
                            "<Lists><List Title=\"Documents\" ServerTemplate=\"101\" /><List Title=\"Tasks\" ServerTemplate=\"107\" /></Lists>"));
                        break;
                    default:
                        LoopbackServer.Write(context.Response, "text/html", "<html />");
                        break;
                }
            }))
            {
                webUrl = server.Url + "/sites/a";
                XmlNode result = new Lists(server.Url + "/sites/a/Lists/Tasks").GetListCollection();

                XmlNodeList lists = result.SelectNodes("//*[local-name()='List']/@Title");
                Assert.Equal(2, lists.Count);
                Assert.Equal("Tasks", lists[1].Value);
                Assert.Equal(new[]
                {
                    "POST /sites/a/Lists/Tasks/_vti_bin/authentication.asmx Mode",
                    "GET /_layouts/authenticate.aspx ",
                    "POST /sites/a/Lists/Tasks/_vti_bin/webs.asmx WebUrlFromPageUrl",
                    "POST /sites/a/_vti_bin/lists.asmx GetListCollection",
                }, calls.ToArray());
                Assert.NotNull(ServiceAuthenticator.CredentialCache[new System.Uri(server.Url)]);
            }
        }
    }
}
