using Microsoft.SharePoint.Client;
using System;
using System.Net;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class miveRenClientContext : ClientContext, IServiceClient
    {
        /// <summary>
        /// Shared by every context in the process, so a digest fetched for a site is reused across
        /// instances until it expires.
        /// </summary>
        public static FormDigestCache FormDigestCache { get; } = new FormDigestCache();

        Uri IServiceClient.Url => new Uri(Url);

        ICredentials IServiceClient.Credentials { get => Credentials; set => Credentials = value; }

        public CookieContainer CookieContainer { get; set; }

        public string AuthorizationHeader { get; set; }

        public miveRenClientContext(
            string webFullUrl,
            bool csomFormDigestHandlingEnabled = false) : base(webFullUrl)
        {
            FormDigestHandlingEnabled = csomFormDigestHandlingEnabled;
            ExecutingWebRequest += HandleExecutingWebRequest;
        }

        public miveRenClientContext(
            Uri webFullUrl,
            bool csomFormDigestHandlingEnabled = false) : base(webFullUrl)
        {
            FormDigestHandlingEnabled = csomFormDigestHandlingEnabled;
            ExecutingWebRequest += HandleExecutingWebRequest;
        }

        private FormDigestInfo GetFormDigest()
        {
            // Check our cache first.
            FormDigestInfo formDigest = FormDigestCache[Url];

            // A digest counts as expired once the current UTC time reaches its Expiration; it is
            // then fetched again and stored back.
            if (formDigest == null || DateTime.UtcNow >= formDigest.Expiration)
            {
                formDigest = GetFormDigestDirect();
                FormDigestCache[Url] = formDigest;
            }

            return formDigest;
        }

        /// <summary>
        /// Both the synchronous and asynchronous paths are run through ServiceExecutor for the same
        /// URL and context.
        /// </summary>
        public override void ExecuteQuery()
        {
            ServiceExecutor.Execute(Url, this, new Action(() =>
            {
                base.ExecuteQuery();
            }), isWebPath: true);
        }

        public override Task ExecuteQueryAsync()
        {
            return ServiceExecutor.ExecuteAsync(Url, this, () =>
            {
                return base.ExecuteQueryAsync();
            }, isWebPath: true);
        }

        /// <summary>
        /// Runs before every web request the context sends, including requests it creates itself,
        /// so headers, credentials and cookies are set per request.
        /// </summary>
        private void HandleExecutingWebRequest(object sender, WebRequestEventArgs e)
        {
            if (NeedsFormDigest(e.WebRequestExecutor.WebRequest))
            {
                FormDigestInfo formDigest = GetFormDigest();
                e.WebRequestExecutor.WebRequest.Headers["X-RequestDigest"] = formDigest.DigestValue;
            }

            // Authentication is ensured before Credentials and CookieContainer are copied, so the
            // request picks up the values set by this step.
            ServiceAuthenticator.EnsureAuthenticated(Url, this, true);

            e.WebRequestExecutor.WebRequest.Credentials = Credentials;

            // MV3357 - Set the cookies from Entra ID authentication on the ClientContext web request. A normal
            // UsernamePasswordCredential or DeviceCodeCredential is fine, but it only sets the cookies on the
            // web request we explicitly take action on. The ClientContext has its own web requests.
            // Some may not have the cookies set, resulting in failures.
            e.WebRequestExecutor.WebRequest.CookieContainer = CookieContainer;
            this.ConfigureRequest(e.WebRequestExecutor.WebRequest);
        }

        /// <summary>
        /// A digest is added manually only when the built-in digest handling is off and the request
        /// targets the ProcessQuery endpoint.
        /// </summary>
        private bool NeedsFormDigest(System.Net.HttpWebRequest request)
        {
            return !FormDigestHandlingEnabled &&
                   request.RequestUri.OriginalString.EndsWith("_vti_bin/client.svc/ProcessQuery",
                                                              StringComparison.OrdinalIgnoreCase);
        }
    }
}
