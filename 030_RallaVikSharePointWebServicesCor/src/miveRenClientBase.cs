/*
 * WCF client base tied into the shared authentication flow. Its constructor attaches an endpoint
 * behavior whose message inspector copies CookieContainer and AuthorizationHeader onto each
 * outgoing message. CreateChannel can first set the transport credential type for on-premises
 * URLs, then calls ServiceAuthenticator.EnsureAuthenticated before building the channel.
 * RunOnChannel runs work through ServiceExecutor.Execute keyed by WebUrl.
 */
using System;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class miveRenClientBase<TChannel> : ClientBase<TChannel>, IServiceClient where TChannel : class
    {
        public string WebUrl { get; }
        public Uri Url => Endpoint.Address.Uri;
        public CookieContainer CookieContainer { get; set; }
        public string AuthorizationHeader { get; set; }

        public bool DiscoverClientCredentialType { get; set; }

        /// <summary>
        /// Reading returns the Windows client credential; writing resolves the NTLM credential for
        /// Url and rebuilds the ClientCredentials behavior, and a null value stores a null
        /// credential.
        /// </summary>
        public ICredentials Credentials { get => ClientCredentials.Windows.ClientCredential; set => ChangeCredential(value?.GetCredential(Url, "NTLM")); }

        private readonly ClientCredentials _defaultCredentials;

        public miveRenClientBase(HttpBindingBase binding, EndpointAddress remoteAddress, string webUrl)
            : base(binding, remoteAddress)
        {
            WebUrl = webUrl;
            Endpoint.EndpointBehaviors.Add(new miveRenClientBaseEndpointBehavior(this));
            // The clone is taken before any credential change, so each ChangeCredential starts
            // from the original settings and does not build on the previous replacement.
            _defaultCredentials = this.ClientCredentials.Clone();
        }

        private void ChangeCredential(NetworkCredential credential)
        {
            // Remove the existing ClientCredentials behavior
            this.Endpoint.Behaviors.Remove<ClientCredentials>();
            // Add a new ClientCredentials behavior with the new credential
            ClientCredentials newCredentials = _defaultCredentials.Clone();
            newCredentials.Windows.ClientCredential = credential;
            this.Endpoint.Behaviors.Add(newCredentials);
        }

        protected override TChannel CreateChannel()
        {
            if (DiscoverClientCredentialType && !UrlUtility.IsSharePointOnline(Url))
            {
                // only does anything when on-prem, which is what we want
                var credType = ServiceAuthenticator.GetClientCredentialType(WebUrl);
                SetTransportCredentialType(credType);
            }

            // Authentication runs each time a channel is created, with WebUrl treated as the web
            // path.
            ServiceAuthenticator.EnsureAuthenticated(WebUrl, this, true);
            return base.CreateChannel();
        }

        // https://support.microsoft.com/en-us/kb/2549455
        private void SetTransportCredentialType(HttpClientCredentialType credentialType)
        {
            // Only basic HTTP and HTTPS bindings are changed; any other binding keeps its
            // configured credential type.
            if (Endpoint.Binding is BasicHttpBinding basicHttpBinding)
            {
                basicHttpBinding.Security.Transport.ClientCredentialType = credentialType;
            }
            else if (Endpoint.Binding is BasicHttpsBinding basicHttpsBinding)
            {
                basicHttpsBinding.Security.Transport.ClientCredentialType = credentialType;
            }
        }

        public TResult RunOnChannel<TResult>(Func<TResult> func)
        {
            return ServiceExecutor.Execute(WebUrl, this, func, true);
        }
    }
}
