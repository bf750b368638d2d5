using System.Collections.Concurrent;
using RallaVik.SharePoint.WebServices.Core;
using Xunit;

namespace DMF.Tests.WebServicesCore
{
    public class ClientContextTests
    {
        [Fact]
        public void ExecuteQuery_SendsTheFormDigestFetchedOncePerSite()
        {
            CredentialProviders.RegisterCredentialPromptProvider(PromptTypes.WindowsPrompt, new WindowsUser());
            var digests = new ConcurrentQueue<string>();
            int digestRequests = 0;
            using (var server = new LoopbackServer(context =>
            {
                string path = context.Request.Url.AbsolutePath;
                string ns = "http://schemas.microsoft.com/sharepoint/soap/";
                if (path.EndsWith("/authentication.asmx"))
                {
                    LoopbackServer.Write(context.Response, "text/xml", $"<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><ModeResponse xmlns=\"{ns}\"><ModeResult>Windows</ModeResult></ModeResponse></soap:Body></soap:Envelope>");
                }
                else if (path.EndsWith("/sites.asmx"))
                {
                    digestRequests++;
                    LoopbackServer.Write(context.Response, "text/xml", $"<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><GetUpdatedFormDigestInformationResponse xmlns=\"{ns}\"><GetUpdatedFormDigestInformationResult><DigestValue>0xD1,01 Jan 2030</DigestValue><TimeoutSeconds>1800</TimeoutSeconds></GetUpdatedFormDigestInformationResult></GetUpdatedFormDigestInformationResponse></soap:Body></soap:Envelope>");
                }
                else if (path.EndsWith("/_vti_bin/client.svc/ProcessQuery"))
                {
                    digests.Enqueue(context.Request.Headers["X-RequestDigest"]);
                    LoopbackServer.Write(context.Response, "application/json", "[{\"SchemaVersion\":\"15.0.0.0\",\"ErrorInfo\":null}]");
                }
            }))
            {
                for (int i = 0; i < 2; i++)
                {
                    using (var context = new miveRenClientContext(server.Url + "/sites/a"))
                    {
                        context.ExecuteQuery();
                    }
                }

                Assert.Equal(new[] { "0xD1,01 Jan 2030", "0xD1,01 Jan 2030" }, digests.ToArray());
                Assert.Equal(1, digestRequests);
            }
        }
    }
}
