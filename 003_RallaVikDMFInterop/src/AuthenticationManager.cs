using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using System;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Holds no channel or token of its own. Each call goes to the local service over a channel, so
    /// disposing only sets a flag.
    /// </summary>
    public class AuthenticationManager : IDisposable
    {
        private bool _disposed;

        public AuthenticationManager()
        {
        }

        /// <summary>
        /// Returns a value indicating if modern authentication (AAD) is enabled and supported for the specified SharePoint web.
        /// </summary>
        /// <param name="path">The path to the SharePoint web.</param>
        /// <returns></returns>
        public bool SupportsModernAuthentication(string path)
        {
            // SharePoint Online counts as modern authentication without asking anyone. Other
            // servers are checked through the local service by path.
            var isAadAuth = SPOUtility.IsSharePointOnline(path);

            if (!isAadAuth)
            {
                // Not SPO online. Check if it supports AAD Auth
                ServiceClient.LocalServiceAsync.RunOnChannel(proxy =>
                {
                    isAadAuth = proxy.IsAadAuth(path);
                });

                // Returns before reading user options, so the registry service is only asked about
                // endpoints that can use AAD.
                if (!isAadAuth)
                {
                    return false;
                }
            }

            // Even when the endpoint supports AAD, the user's EnableModernAuthentication option
            // has the final say.
            var enableModernAuthentication = false;
            ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy =>
            {
                enableModernAuthentication = proxy.GetUserOptions().EnableModernAuthentication.Value;
            });

            return enableModernAuthentication;
        }

        /// <summary>
        /// Signs out the specified endpoint by removing all associated accounts and cached tokens.
        /// </summary>
        /// <param name="path">The path to the website being signed out.</param>
        /// <returns></returns>
        public async Task SignOutAsync(string path)
        {
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.SignOutAsync(path));
        }

        /// <summary>
        /// Signs into the specified SharePoint website using MSAL.
        /// </summary>
        /// <param name="path">The path to the SharePoint website.</param>
        /// <returns></returns>
        public async Task<AuthenticationResult> SignInAsync(string path)
        {
            ServiceTypes.Identity.AuthenticationResult result = null;
            // The lambda assigns the captured local, which is read only after the channel call has
            // been awaited. WrapObject turns a null service result into a null return.
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.SignInAsync(path));

            return ProxyObject.WrapObject<AuthenticationResult>(result);
        }

        /// <summary>
        /// Attempts to sign the user into the specified SharePoint website using the cache user account.
        /// </summary>
        /// <param name="path">The path to the site.</param>
        /// <returns></returns>
        public async Task<AuthenticationResult> SignInSilentAsync(string path)
        {
            ServiceTypes.Identity.AuthenticationResult result = null;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.SignInSilentAsync(path));

            return ProxyObject.WrapObject<AuthenticationResult>(result);
        }

        /// <summary>
        /// Prompts for a different account for the path, using parentWindow as the owner handle
        /// passed to the local service.
        /// </summary>
        public async Task<AuthenticationResult> SwitchAccountAsync(string path, IntPtr parentWindow)
        {
            ServiceTypes.Identity.AuthenticationResult result = null;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.SwitchAccountAsync(path, parentWindow));

            return ProxyObject.WrapObject<AuthenticationResult>(result);
        }

        [Obsolete("Use the AcquireTokenSilentAsync(string path, string[] scopes) overload. If you specify a resource the .default scope will be appended to it.")]
        public async Task<AuthenticationResult> AcquireTokenSilentAsync(string path, string resource)
        {
            // For a resource R, the single scope requested is R + "/.default".
            return await AcquireTokenSilentAsync(path, new string[] { resource + "/.default" });
        }

        public async Task<AuthenticationResult> AcquireTokenSilentAsync(string path, string[] scopes)
        {
            ServiceTypes.Identity.AuthenticationResult result = null;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => result = await proxy.AcquireTokenSilentAsync(path, scopes));

            return ProxyObject.WrapObject<AuthenticationResult>(result);
        }

        /// <summary>
        /// Gets a <see cref="ClientContext"/> supporting modern authentication (AAD) for the specified web URL.
        /// </summary>
        /// <param name="webFullUrl">The web full URL.</param>
        /// <returns></returns>
        public static async Task<ClientContext> GetAuthenticatedContextAsync(string webFullUrl)
        {
            // Never prompts. Falls back to miveRenClientContext when modern authentication is off,
            // silent sign-in returns null, or the token is blank.
            using (var authenticationManager = new AuthenticationManager())
            {
                // If SPO, add the authorization header for AAD
                if (authenticationManager.SupportsModernAuthentication(webFullUrl))
                {
                    var authenticationResult = await authenticationManager.SignInSilentAsync(webFullUrl);

                    if (authenticationResult != null && !string.IsNullOrWhiteSpace(authenticationResult.AccessToken))
                    {
                        return GetTokenAuthenticatedContext(webFullUrl, authenticationResult.AccessToken);
                    }
                }

                return miveRenClientContext.Create(webFullUrl);
            }
        }

        private static ClientContext GetTokenAuthenticatedContext(string webFullUrl, string accessToken)
        {
            var context = new ClientContext(webFullUrl);
            // The token string is captured once, so every request from this context sends that
            // same bearer value.
            context.ExecutingWebRequest += (sender, args) =>
            {
                args.WebRequestExecutor.RequestHeaders["Authorization"] = "Bearer " + accessToken;
            };

            return context;
        }

        public static async Task<System.Net.Http.HttpClient> GetAuthenticatedHttpClientAsync(string path)
        {
            using (var authenticationManager = new AuthenticationManager())
            {
                // If SPO, add the authorization header for AAD
                if (authenticationManager.SupportsModernAuthentication(path))
                {
                    var authenticationResult = await authenticationManager.SignInSilentAsync(path);

                    if (authenticationResult != null && !string.IsNullOrWhiteSpace(authenticationResult.AccessToken))
                    {
                        // The caller owns the returned HttpClient and disposes it.
                        var httpClient = new System.Net.Http.HttpClient
                        {
                            DefaultRequestHeaders =
                            {
                                Authorization = new AuthenticationHeaderValue("Bearer", authenticationResult.AccessToken)
                            }
                        };

                        return httpClient;
                    }
                }

                // Same fallback as GetAuthenticatedContextAsync when no silent token is available.
                return mvHttpClient.Create(path);
            }
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                _disposed = true;
            }
        }
    }
}
