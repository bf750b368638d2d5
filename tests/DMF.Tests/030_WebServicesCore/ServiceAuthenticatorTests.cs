using System;
using System.Net;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using RallaVik.SharePoint.WebServices.Core;
using Xunit;

namespace DMF.Tests.WebServicesCore
{
    public class ServiceAuthenticatorTests
    {
        private sealed class Client : IServiceClient
        {
            public Uri Url { get; } = new Uri("http://localhost/sites/a");
            public ICredentials Credentials { get; set; }
            public CookieContainer CookieContainer { get; set; }
            public string AuthorizationHeader { get; set; }
            public void Dispose() { }
        }

        [Fact]
        public async Task ExecuteAsync_ACanceledCall_EndsCanceled()
        {
            var client = new Client();
            Task<string> call = ServiceExecutor.ExecuteAsync(client.Url.ToString(), client, () => Task.FromCanceled<string>(new CancellationToken(true)));

            Assert.Same(call, await Task.WhenAny(call, Task.Delay(5000)));
            Assert.True(call.IsCanceled);
        }

        [Fact]
        public void GetClientCredentialType_ReadsTheSchemeOfTheChallenge()
        {
            using (var server = new LoopbackServer(context =>
            {
                context.Response.StatusCode = 401;
                context.Response.AddHeader("WWW-Authenticate", "NTLM");
            }))
            {
                Assert.Equal(HttpClientCredentialType.Ntlm, ServiceAuthenticator.GetClientCredentialType(server.Url + "/sites/a"));
            }
        }

        [Fact]
        public void IsAadAuth_SharePointOnlineAndTheAppProxyRedirect()
        {
            Assert.True(ServiceAuthenticator.IsAadAuth("https://contoso.sharepoint.com/sites/a", out AadAppClientInfo none));
            Assert.Null(none);

            using (var server = new LoopbackServer(context =>
            {
                context.Response.StatusCode = 302;
                context.Response.AddHeader("x-ms-proxy-app-id", "11111111-2222-3333-4444-555555555555");
                context.Response.AddHeader("Location", "https://login.microsoftonline.com/contoso.example/oauth2/authorize?client_id=x");
            }))
            {
                Assert.True(ServiceAuthenticator.IsAadAuth(server.Url + "/sites/a", out AadAppClientInfo info));
                Assert.Equal("https://login.microsoftonline.com/contoso.example/", info.Authority);
                Assert.Equal(new[] { "11111111-2222-3333-4444-555555555555/.default" }, info.Scopes);
            }
        }
    }
}
