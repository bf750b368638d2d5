/*
 * Signs a ServiceAuthenticator in through the Azure AD provider registered in CredentialProviders,
 * either with auth cookies or, for an app proxy, with a bearer token. Both paths check
 * registration, ask the provider for credentials, verify them with
 * ServiceAuthenticator.CheckIsAuthenticated, and store them on the authenticator only after that
 * check passes. ClearCache empties the static cookie and token caches and the pooled services.
 */
using System;
using System.Security.Authentication;
using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    using System;

    public static class AadAuthentication
    {
        /// <summary>
        /// The checks run in this order so the dictionary is never indexed while it is null or
        /// lacks the Azure AD key; a key mapped to null also counts as unregistered.
        /// </summary>
        public static bool IsRegistered => CredentialProviders.RegisteredCredentialPromptProviders != null &&
            CredentialProviders.RegisteredCredentialPromptProviders.ContainsKey(PromptTypes.AzureActiveDirectory) &&
            CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.AzureActiveDirectory] != null;

        public static void ClearCache()
        {
            ServiceAuthenticator.CookieCache.Clear();
            ServiceAuthenticator.AadAuthResultCache.Clear();

            ServicePool.ClearServices();
        }

        public static void Authenticate(ServiceAuthenticator wsa)
        {
            EnsureProviderRegistered();

            var provider = CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.AzureActiveDirectory];
            var credentials = provider.GetCredentials(wsa);

            // Any result that is not a CookieContainer, including null, is treated as a failed
            // sign-in.
            if (!(credentials is CookieContainer authCookies))
            {
                throw new AuthenticationException("Unable to sign in. Auth cookies not found.");
            }
            // Verification targets Path when it is a web path and BasePath otherwise;
            // wsa.CookieContainer stays unchanged whenever either check throws.
            if (!ServiceAuthenticator.CheckIsAuthenticated(wsa.PathIsWebPath ? wsa.Path.ToString() : wsa.BasePath.ToString(), null, authCookies, null))
            {
                throw new AuthenticationException("Unable to sign in. Auth cookies invalid.");
            }
            wsa.CookieContainer = authCookies;
        }

        public static AadAuthResult AuthenticateAadAppProxy(ServiceAuthenticator wsa, AadAppClientInfo appProxyInfo)
        {
            EnsureProviderRegistered();

            // Only a provider that also implements IAadProvider can issue tokens, so a plain
            // ICredentialProvider registered for Azure AD fails here and not in
            // EnsureProviderRegistered.
            if (!(CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.AzureActiveDirectory] is IAadProvider provider))
            {
                throw new AuthenticationException("Unable to sign in. Authenticating via Azure AD App Proxy requires an IAadProvider credential provider.");
            }

            AadAuthResult authResult = null;
            // Run blocks the calling thread until the token request finishes, which keeps this
            // method synchronous; the request always uses Path, even when the verification below
            // uses BasePath.
            provider.JoinableTaskFactory.Run(async () =>
            {
                authResult = await provider.GetTokenAsync(wsa.Path.ToString(), appProxyInfo.Authority, appProxyInfo.Scopes, appProxyInfo.AppInfo);
            });

            if (authResult == null)
            {
                throw new AuthenticationException("Unable to sign in. Authentication result invalid.");
            }

            var authHeader = authResult.CreateAuthorizationHeader();
            if(!ServiceAuthenticator.CheckIsAuthenticated(wsa.PathIsWebPath ? wsa.Path.ToString() : wsa.BasePath.ToString(), null, null, authHeader))
            {
                throw new AuthenticationException("Unable to sign in. Authentication result invalid.");
            }
            // The header is stored only after the server accepted it, and the full result is
            // returned alongside it.
            wsa.AuthorizationHeader = authHeader;

            return authResult;
        }

        private static void EnsureProviderRegistered()
        {
            if (!IsRegistered)
            {
                throw new InvalidOperationException("No Active Directory credential provider registered.");
            }
        }
    }
}
