/*
 * Gets Azure AD tokens through MSAL for SharePoint Online sites and turns them into SharePoint
 * auth cookies or context info. Each token request builds a public client application and binds
 * its user token cache to a file under TokenCachePath, one file per URI authority, through an
 * MsalCacheHelper. When that file is new and holds no accounts, it is seeded with another cache
 * file whose accounts belong to the same tenant. Tokens are tried silently first, then
 * interactively on the main thread, with events that let a host take over the sign-in. Tenant ids
 * come from the realm in an unauthenticated WWW-Authenticate response and are cached by authority.
 */
using Microsoft.Identity.Client;
using Microsoft.Identity.Client.Extensions.Msal;
using Microsoft.VisualStudio.Threading;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Runtime.Serialization.Json;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class AadProvider : ICredentialProvider, IAadProvider
    {
        private readonly JoinableTaskFactory _joinableTaskFactory;
        public event EventHandler<AadSignInEventArgs> BeforeInteractiveSignIn;
        public event EventHandler<AadSignInEventArgs> AfterInteractiveSignIn;

        /// <summary>
        /// Constructor for AAD Provider to support integrated SSO to new AAD
        /// </summary>
        /// <param name="joinableTaskFactory">helps ensure we do not make reentrancy mistakes on windows msg pump thread otherwise we cause a deadlock due to inner pumping.</param>
        public AadProvider(string clientId, Uri redirectUri, string tokenCachePath, JoinableTaskFactory joinableTaskFactory)
            : this(clientId, redirectUri, joinableTaskFactory)
        {
            // A path with an extension is taken as a file, so its directory is used instead. For
            // example, "C:\cache\tokens.bin" becomes "C:\cache", while "C:\cache" is kept as is.
            TokenCachePath = Path.HasExtension(tokenCachePath) ? Path.GetDirectoryName(tokenCachePath) : tokenCachePath;
        }

        /// <summary>
        /// Constructor for AAD Provider to support integrated SSO to new AAD
        /// </summary>
        /// <param name="joinableTaskFactory">helps ensure we do not make reentrancy mistakes on windows msg pump thread otherwise we cause a deadlock due to inner pumping.</param>
        public AadProvider(string clientId, Uri redirectUri, JoinableTaskFactory joinableTaskFactory)
        {
            _joinableTaskFactory = joinableTaskFactory;
            // The cache lifetime is passed as seconds: 60 minutes gives 3600.
            _tenantIdCache = new AsyncLazyCache<Guid>(TimeSpan.FromMinutes(60).TotalSeconds, _joinableTaskFactory);
            DefaultAppInfo = new AadAppInfo(clientId, redirectUri);
        }

        public AadAppInfo DefaultAppInfo { get; }
        public string TokenCachePath { get; }
        public bool UseBroker { get; set; } = true;

        /// <summary>
        /// Holds one lazily created helper per cache file name, so concurrent callers for the same
        /// site await a single MsalCacheHelper.CreateAsync. The ignore-case comparer makes host
        /// names that differ only in case share one entry.
        /// </summary>
        private readonly ConcurrentDictionary<string, AsyncLazy<MsalCacheHelper>> _tokenCacheHelpers = new ConcurrentDictionary<string, AsyncLazy<MsalCacheHelper>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// The cache is registered before the application is returned, so the first
        /// GetAccountsAsync made by the caller already sees accounts persisted on disk.
        /// </summary>
        public async Task<IPublicClientApplication> CreatePublicClientApplicationAsync(string path, string authority, AadAppInfo appInfo)
        {
            IPublicClientApplication pca = PublicClientApplicationBuilder.Create(appInfo.ClientId)
                .WithAuthority(authority, validateAuthority: true)
                .WithRedirectUri(appInfo.RedirectUri.OriginalString)
                .WithLegacyCacheCompatibility(false)
                .WithWindowsBroker(this)
                .Build();

            await RegisterTokenCacheAsync(path, pca);
            return pca;
        }

        /// <summary>
        /// Any failure here is logged and swallowed, so the application still works, only with its
        /// in-memory cache.
        /// </summary>
        private async Task RegisterTokenCacheAsync(string path, IPublicClientApplication pca)
        {
            try
            {
                (MsalCacheHelper cacheHelper, bool created) = await GetCacheHelperAsync(path);
                // GetCacheHelperAsync gives a null helper when TokenCachePath is blank; then no
                // persistent cache is used.
                if (cacheHelper == null)
                {
                    return;
                }
                cacheHelper.RegisterCache(pca.UserTokenCache);
                // This must run after RegisterCache, because TryLoadCacheAsync reads accounts
                // through the application's now-bound cache.
                await TryLoadCacheAsync(path, pca, (cacheHelper, created));
            }
            catch (Exception ex)
            {
                Logging.writeError($"Failed to register token cache. {ex.Message}");
            }
        }

        /// <summary>
        /// Seeds a newly created, empty cache file with the raw contents of an existing cache file
        /// from the same tenant, so another site of that tenant can be reached without a fresh
        /// sign-in.
        /// </summary>
        private async Task TryLoadCacheAsync(string path, IPublicClientApplication pca, (MsalCacheHelper cacheHelper, bool created) cacheHelper)
        {
            try
            {
                IEnumerable<IAccount> accounts = null;
                try
                {
                    // A client-side MSAL failure while reading accounts is treated like having no
                    // accounts.
                    accounts = await pca.GetAccountsAsync();
                }
                catch (MsalClientException)
                {
                }
                // Seeding happens only when there are no accounts and the cache file did not exist
                // before the helper was obtained. An existing file is never overwritten.
                if (accounts?.Any() == true || !cacheHelper.created)
                {
                    return;
                }

                // The tenant is looked up from the scheme and server of the site path; Guid.Empty
                // means the lookup failed.
                Guid tenantId = await GetTenantIdWithCacheAsync(GetUriSchemeAndServer(path));
                if (tenantId == Guid.Empty)
                {
                    return;
                }

                MsalCacheHelper helperWithAccount = await FindFirstCacheHelperWithAccountForTenantAsync(tenantId, pca.Authority, pca.AppConfig);
                if (helperWithAccount == null)
                {
                    return;
                }

                // Copies the unencrypted bytes from the matching file into this site's cache
                // storage.
                byte[] cache = helperWithAccount.LoadUnencryptedTokenCache();
                cacheHelper.cacheHelper.SaveUnencryptedTokenCache(cache);
            }
            catch (Exception ex)
            {
                Logging.writeError($"Failed to load token cache. {ex.Message}");
            }
        }

        /// <summary>
        /// Scans every .bin file in TokenCachePath, the current site's own file included, and
        /// returns the first whose accounts have a home tenant equal to tenantId. Each file is read
        /// through a throwaway application built with the same client id, authority and redirect
        /// URI.
        /// </summary>
        private async Task<MsalCacheHelper> FindFirstCacheHelperWithAccountForTenantAsync(Guid tenantId, string authority, IAppConfig appConfig)
        {
            var cacheHelpers = await CreateCacheHelpersFromStorageAsync();
            if (cacheHelpers == null)
            {
                return null;
            }

            foreach (MsalCacheHelper helper in cacheHelpers)
            {
                var cachePca = PublicClientApplicationBuilder.Create(appConfig.ClientId)
                    .WithAuthority(authority, validateAuthority: true)
                    .WithRedirectUri(appConfig.RedirectUri)
                    .WithLegacyCacheCompatibility(false)
                    .WithWindowsBroker(this)
                    .Build();
                try
                {
                    helper.RegisterCache(cachePca.UserTokenCache);
                    var accounts = await cachePca.GetAccountsAsync();
                    // Accounts with no HomeAccountId, or whose tenant id does not parse as a GUID,
                    // never match.
                    bool isMatch = accounts.Any(a => Guid.TryParse(a.HomeAccountId?.TenantId, out Guid value) && value == tenantId);
                    if (isMatch)
                    {
                        return helper;
                    }
                }
                catch
                {
                    // Just wrong tenant.
                }
                finally
                {
                    // Runs on every path, including the early return, so the throwaway application
                    // is detached from the file before the next one is tried.
                    helper.UnregisterCache(cachePca.UserTokenCache);
                }
            }

            return null;
        }

        /// <summary>
        /// Derives the cache file name from the path's URI authority by splitting on characters
        /// that are invalid in file names and joining with "_". On Windows, an authority "srv:8443"
        /// gives "srv_8443_MSAL.bin". The second tuple value is true when that file was not on
        /// disk.
        /// </summary>
        protected async Task<(MsalCacheHelper, bool)> GetCacheHelperAsync(string path)
        {
            if (string.IsNullOrWhiteSpace(TokenCachePath))
            {
                return (null, false);
            }

            var appUri = new Uri(path);
            string encodedUri = string.Join("_", appUri.Authority.Split(Path.GetInvalidFileNameChars()));
            string tokenFile = $"{encodedUri}_MSAL.bin";
            AsyncLazy<MsalCacheHelper> helper = _tokenCacheHelpers.GetOrAdd(tokenFile, key =>
            {
                var tokenStorageProperties = new StorageCreationPropertiesBuilder(key, TokenCachePath)
                    .Build();
                return new AsyncLazy<MsalCacheHelper>(() => MsalCacheHelper.CreateAsync(tokenStorageProperties), _joinableTaskFactory);
            });
            // Existence is checked before the helper is awaited, so the flag reflects the disk
            // state before MSAL creates or touches the file.
            bool tokenCacheFileExists = File.Exists(Path.Combine(TokenCachePath, tokenFile));
            MsalCacheHelper cacheHelper = await helper.GetValueAsync();
            return (cacheHelper, !tokenCacheFileExists);
        }

        /// <summary>
        /// Creates a new helper for each top-level .bin file on every call; these are not stored in
        /// _tokenCacheHelpers. Returns null without a cache path, or an empty list when there are
        /// no files.
        /// </summary>
        private async Task<IEnumerable<MsalCacheHelper>> CreateCacheHelpersFromStorageAsync()
        {
            if (string.IsNullOrWhiteSpace(TokenCachePath))
            {
                return null;
            }

            var cacheHelpers = new List<MsalCacheHelper>();
            var cacheFiles = Directory.EnumerateFiles(TokenCachePath, "*.bin", SearchOption.TopDirectoryOnly);
            foreach (string cacheFile in cacheFiles)
            {
                var tokenStorageProperties = new StorageCreationPropertiesBuilder(Path.GetFileName(cacheFile), Path.GetDirectoryName(cacheFile))
                    .Build();
                var cacheHelper = await MsalCacheHelper.CreateAsync(tokenStorageProperties);
                cacheHelpers.Add(cacheHelper);
            }

            return cacheHelpers;
        }

        public async Task<AuthenticationResult> GetTokenAsync(string path, string authority, string[] scopes, AadAppInfo appInfo)
        {
            IPublicClientApplication pca = await CreatePublicClientApplicationAsync(path, authority, appInfo);
            return await GetTokenAsync(pca, scopes);
        }

        /// <summary>
        /// Tries a silent token with the first cached account; with no account MSAL throws
        /// MsalUiRequiredException, which leads to interactive sign-in. MSAL failures are logged
        /// and give null, while other exceptions propagate.
        /// </summary>
        public async Task<AuthenticationResult> GetTokenAsync(IPublicClientApplication pca, string[] scopes)
        {
            AuthenticationResult authResult = null;
            try
            {
                IEnumerable<IAccount> cachedAccounts = await pca.GetAccountsAsync();
                authResult = await pca.AcquireTokenSilent(scopes, cachedAccounts.FirstOrDefault()).ExecuteAsync();
            }
            catch (MsalUiRequiredException)
            {
                try
                {
                    // A MsalUiRequiredException happened on AcquireTokenSilent. 
                    // This indicates you need to call AcquireTokenInteractive to acquire a token
                    authResult = await AcquireTokenInteractiveAsync(pca, scopes);
                }
                catch (MsalException msalex)
                {
                    LogError(msalex);
                }
            }
            catch (MsalException ex)
            {
                LogError(ex);
            }

            return authResult;
        }

        /// <summary>
        /// If a BeforeInteractiveSignIn handler neither sets Handled nor supplies a Result, MSAL's
        /// interactive flow runs on the main thread, parented to args.ParentWindow when one is
        /// given. AfterInteractiveSignIn fires in the finally block unless Handled is set, even
        /// when sign-in throws. Its sender is the scopes array. The result may be null.
        /// </summary>
        protected async Task<AuthenticationResult> AcquireTokenInteractiveAsync(IPublicClientApplication pca, string[] scopes)
        {
            var args = new AadSignInEventArgs(this, pca, scopes);
            try
            {
                BeforeInteractiveSignIn?.Invoke(this, args); // provides default implementation
                if (!args.Handled && !args.HasResult) // default handler did nothing
                {
                    // Ensure we don't deadlock on the msg pump by requesting from MainThread
                    await _joinableTaskFactory.SwitchToMainThreadAsync(default(CancellationToken));
                    var builder = pca.AcquireTokenInteractive(scopes);
                    if (args.ParentWindow != IntPtr.Zero)
                    {
                        builder = builder.WithParentActivityOrWindow(args.ParentWindow);
                    }

                    // ConfigureAwait(false) lets the continuation resume off the main thread once
                    // the interactive call completes.
                    args.Result = await builder.ExecuteAsync().ConfigureAwait(false);
                }
            }
            finally
            {
                if (!args.Handled)
                {
                    // provides default implementation
                    AfterInteractiveSignIn?.Invoke(scopes, args);
                }
            }
            return args.Result;
        }

        private readonly AsyncLazyCache<Guid> _tenantIdCache;

        private async Task<Guid> GetTenantIdWithCacheAsync(string tenantUrl)
        {
            var uri = new Uri(tenantUrl);
            string key = uri.GetComponents(UriComponents.StrongAuthority, UriFormat.SafeUnescaped);
            return await _tenantIdCache.AddOrGetExistingAsync(key, () => GetTenantIdAsync(tenantUrl));
        }

        /// <summary>
        /// Authenticates to SharePoint using a web url and authorization header.
        /// </summary>
        /// <param name="webUrl">The base web URL for authorization.</param>
        /// <param name="authHeader">The built authorization header.</param>
        /// <returns>A list of cookies to be used with subsequent SharePoint requests.</returns>
        public static async Task<CookieContainer> AuthenticateNativeClientAsync(string webUrl, string authHeader)
        {
            string url = webUrl.TrimEnd('/') + "/_api/SP.OAuth.NativeClient/Authenticate";
            var cookies = new CookieContainer();
            var handler = new HttpClientHandler
            {
                CookieContainer = cookies
            };
            var httpClient = new HttpClient(handler);
            var request = new HttpRequestMessage(HttpMethod.Post, url);
            request.Headers.TryAddWithoutValidation("Authorization", authHeader);
            request.Headers.TryAddWithoutValidation("X-IDCRL_ACCEPTED", "t");

            var response = await httpClient.SendAsync(request);
            return response.IsSuccessStatusCode ? cookies : null;
        }

        /// <summary>
        /// Returns null when the path is not SharePoint Online or no token is obtained. The POST
        /// has an empty body, and the reply is read as verbose OData, which wraps the payload in
        /// "d". An error status surfaces as a WebException from GetResponseAsync.
        /// </summary>
        public async Task<SPContextInfo.ContextWebInformation> GetSharePointContextWebInfoAsync(string path)
        {
            AuthenticationResult result = await GetSharePointOnlineTokenAsync(path);
            if (result == null)
            {
                return null;
            }
            var request = (HttpWebRequest)WebRequest.Create(path.TrimEnd('/') + "/_api/contextinfo");
            request.Headers[HttpRequestHeader.Authorization] = result.CreateAuthorizationHeader();
            request.Method = "POST";
            request.ContentType = "application/x-www-url-encoded";
            request.Accept = "application/json; odata=verbose";
            request.ContentLength = 0;
            using (WebResponse response = await request.GetResponseAsync())
            using (Stream stream = response.GetResponseStream())
            {
                var serializer = new DataContractJsonSerializer(typeof(SPContextInfo));
                var spResult = (SPContextInfo)serializer.ReadObject(stream);
                return spResult.d.GetContextWebInformation;
            }
        }

        public static string GetSharePointOnlineDefaultScope(string path)
        {
            string authority = GetUriSchemeAndServer(path);
            return authority + "/.default";
        }

        private static string GetUriSchemeAndServer(string path)
        {
            var uri = new Uri(path);
            return uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);
        }

        /// <summary>
        /// The error code and the inner message are appended only when there is an inner exception.
        /// </summary>
        protected static void LogError(MsalException ex)
        {
            string txt = ex.Message;
            if (ex.InnerException != null)
            {
                txt = $"{txt}   Error Code: {ex.ErrorCode}   Inner Exception: {ex.InnerException.Message}";
            }
            Logging.writeError(txt);
        }

        /// <summary>
        /// Gives AzureCloudInstance.None for paths that are not SharePoint Online.
        /// </summary>
        public static AzureCloudInstance GetSharePointOnlineCloudInstance(string path)
        {
            return UrlUtility.IsSharePointOnline(path, out AzureCloudInstance cloudInstance) ? cloudInstance : AzureCloudInstance.None;
        }

        /// <summary>
        /// Maps each cloud to its login endpoint followed by "/common/", the authority used when no
        /// tenant id is known.
        /// </summary>
        public static ReadOnlyDictionary<AzureCloudInstance, string> CommonAuthorityEndpoints { get; } = new ReadOnlyDictionary<AzureCloudInstance, string>(
            UrlUtility.AADLoginEndpoints.ToDictionary(x => x.Key, x => x.Value + "/common/"));

        /// <summary>
        /// The comparison is exact and case-sensitive, so an authority without the trailing slash
        /// does not count as common.
        /// </summary>
        public static bool IsCommonAuthorityEndpoint(string authority) => CommonAuthorityEndpoints.Values.Any(endpoint => endpoint == authority);

        /// <summary>
        /// The "D" format writes the GUID with hyphens, giving "&lt;login
        /// endpoint&gt;/xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx/".
        /// </summary>
        public static string CreateAuthority(AzureCloudInstance cloudInstance, Guid tenantId) => string.Format("{0}/{1:D}/", UrlUtility.AADLoginEndpoints[cloudInstance], tenantId);

        /// <summary>
        /// Returns the first path segment with its slash trimmed: an authority ending in "/abc/"
        /// has segments "/" and "abc/", giving "abc". Returns null for common endpoints, unparsable
        /// strings and authorities without a path.
        /// </summary>
        public static string GetTenantIdFromAuthority(string authority)
        {
            if (IsCommonAuthorityEndpoint(authority))
            {
                // Common and organizations endpoint doesn't have tenant Id.
                return null;
            }
            if (Uri.TryCreate(authority, UriKind.Absolute, out var uri) && uri.Segments.Length > 1)
            {
                return uri.Segments[1].Trim('/');
            }
            return null;
        }

        /// <summary>
        /// Expects the service to reject the empty bearer token with a header like Bearer
        /// realm="&lt;guid&gt;". A successful response, an error without a response, or a missing
        /// header or realm gives Guid.Empty. Exceptions other than WebException propagate.
        /// </summary>
        public static async Task<Guid> GetTenantIdAsync(string tenantUrl)
        {
            var proxy = WebRequest.GetSystemWebProxy();
            proxy.Credentials = CredentialCache.DefaultNetworkCredentials;

            // Request with an empty bearer token to get the WWW-Authenticate header in the response.
            var request = WebRequest.Create(string.Format("{0}/{1}", tenantUrl.TrimEnd('/'), "_vti_bin/client.svc"));
            request.Proxy = proxy;
            // This uses the "name: value" overload to send a bearer token with an empty value.
            request.Headers.Add("Authorization: Bearer ");

            try
            {
                using (await request.GetResponseAsync())
                {
                }
            }
            catch (WebException ex)
            {
                if (ex.Response == null)
                {
                    return Guid.Empty;
                }

                string wwwAuthHeader = ex.Response.Headers["WWW-Authenticate"];
                if (string.IsNullOrEmpty(wwwAuthHeader))
                {
                    return Guid.Empty;
                }

                const string BearerRealm = "Bearer realm=\"";
                int index = wwwAuthHeader.IndexOf(BearerRealm, StringComparison.Ordinal);
                if (index < 0)
                {
                    return Guid.Empty;
                }

                int tenantIdStartIndex = index + BearerRealm.Length;
                // Takes exactly the 36 characters of a hyphenated GUID after the opening quote.
                // The length check keeps Substring in range when the header is cut short.
                if (wwwAuthHeader.Length >= tenantIdStartIndex + 36 &&
                    Guid.TryParse(wwwAuthHeader.Substring(tenantIdStartIndex, 36), out Guid tenantId))
                {
                    return tenantId;
                }
            }

            return Guid.Empty;
        }

        /// <summary>
        /// Null in gives null out. The authority stored is the one requested, not one read from the
        /// result.
        /// </summary>
        private static AadAuthResult AadAuthResultFromAuthenticationResult(AuthenticationResult result, string authority, AadAppInfo appInfo)
        {
            if (result == null)
            {
                return null;
            }
            return new AadAuthResult
            {
                AccessToken = result.AccessToken,
                TenantId = result.TenantId,
                Authority = authority,
                Scopes = result.Scopes.ToArray(),
                AppInfo = appInfo
            };
        }

        /// <summary>
        /// Synchronous bridge for callers that need credentials: JoinableTaskFactory.Run blocks
        /// without deadlocking the main thread, and Task.Run starts the token work off it. Uses the
        /// web path when the resource is one, else its base path. Returns null when no token or no
        /// cookies are obtained.
        /// </summary>
        object ICredentialProvider.GetCredentials(IWebResource resource)
        {
            string path = resource.PathIsWebPath ? resource.Path.ToString() : resource.BasePath.ToString();
            CookieContainer cookies = null;

            _joinableTaskFactory.Run(async () =>
            {
                await Task.Run(async () =>
                {
                    AuthenticationResult result = await GetSharePointOnlineTokenAsync(path);
                    if (result != null)
                    {
                        cookies = await AuthenticateNativeClientAsync(path, result.CreateAuthorizationHeader());
                    }
                });
            });
            return cookies;
        }

        /// <summary>
        /// Starts from the cloud's common authority and switches to a tenant-specific one only when
        /// a tenant id is found, for example "&lt;endpoint&gt;/&lt;tenant&gt;/" instead of
        /// "&lt;endpoint&gt;/common/".
        /// </summary>
        async Task<AuthenticationResult> GetSharePointOnlineTokenAsync(string path)
        {
            if (!UrlUtility.IsSharePointOnline(path, out AzureCloudInstance cloudInstance))
            {
                return null;
            }
            string tenantUrl = GetUriSchemeAndServer(path);
            string defaultScope = GetSharePointOnlineDefaultScope(path);
            string authority = CommonAuthorityEndpoints[cloudInstance];
            Guid tenantId = await GetTenantIdWithCacheAsync(tenantUrl);
            if (tenantId != Guid.Empty)
            {
                authority = CreateAuthority(cloudInstance, tenantId);
            }
            return await GetTokenAsync(path, authority, new[] { defaultScope }, DefaultAppInfo);
        }

        ICookieProvider ICredentialProvider.CookieProvider { get; set; }
        /// <summary>
        /// No default network credentials are offered; GetCredentials supplies cookies instead.
        /// </summary>
        ICredentials ICredentialProvider.GetDefaultCredentials(IWebResource resource) => null;
        /// <summary>
        /// Maps the MSAL result into an AadAuthResult on the default scheduler. A faulted token
        /// task makes task.Result throw, so the returned task faults too.
        /// </summary>
        Task<AadAuthResult> IAadProvider.GetTokenAsync(string path, string authority, string[] scopes, AadAppInfo appInfo)
            => GetTokenAsync(path, authority, scopes, appInfo).ContinueWith(task => AadAuthResultFromAuthenticationResult(task.Result, authority, appInfo), TaskScheduler.Default);
        string IAadProvider.GetSharePointOnlineDefaultScope(string path) => GetSharePointOnlineDefaultScope(path);
        JoinableTaskFactory IAadProvider.JoinableTaskFactory => _joinableTaskFactory;
    }
}
