/*
 * Authenticates a SharePoint web service client against its site before use, choosing between
 * cached results, AAD (for SharePoint Online or app-proxy-fronted servers), Windows and Forms
 * authentication. EnsureAuthenticated builds a short-lived ServiceAuthenticator that probes the
 * server under a global lock. Whatever credentials, cookies or authorization header it obtains are
 * copied onto the caller's IServiceClient and onto its own Authentication and Webs SOAP proxies.
 * Results go into three static caches keyed by the site's scheme-and-server Uri, so later
 * authenticators for the same server can skip the probe. Static helpers send raw OPTIONS and GET
 * requests to detect login state, the HTTP credential scheme and app proxy redirects, and memoise
 * the last two per host and port.
 */
namespace RallaVik.SharePoint.WebServices.Core
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Net;
    using System.ServiceModel;
    using System.Web;
    using Authentication;

    public class ServiceAuthenticator : IDisposable, IWebResource
    {
        #region Fields
        /// <summary>
        /// Both SOAP endpoints are appended to the full site path rather than the server root, so
        /// they address the web the caller pointed at.
        /// </summary>
        private const string AuthenticationServiceRelativeUrl = "/_vti_bin/authentication.asmx";
        private const string WebsServiceRelativeUrl = "/_vti_bin/webs.asmx";
        /// <summary>
        /// When the first page redirects to the second, GetAuthenticateResponse follows that one
        /// redirect by hand.
        /// </summary>
        internal const string AuthenticatePageRelativeUrl = "/_layouts/authenticate.aspx";
        internal const string Authenticate15PageRelativeUrl = "/_layouts/15/authenticate.aspx";

        private readonly IServiceClient _serviceClient;
        private readonly Authentication.Authentication _authenticationService;
        private readonly Webs.Webs _websService;

        /// <summary>
        /// Milliseconds, so every probe and SOAP call made here gives up after 10 seconds.
        /// </summary>
        internal const int Timeout = 10000;
        private ICredentials _credentials;
        private CookieContainer _cookieContainer;
        private string _authorizationHeader;

        #endregion Fields

        #region PRIVATE (static)

        /// <summary>
        /// One cache per kind of authentication result, looked up by type through the three static
        /// properties below; ClearAuthenticationCache walks all of them.
        /// </summary>
        private static readonly ReadOnlyDictionary<Type, IAuthenticationCache> s_authenticationCaches
            = new ReadOnlyDictionary<Type, IAuthenticationCache>(new Dictionary<Type, IAuthenticationCache>
            {
                { typeof(ICredentials), new AuthenticationCache<ICredentials>() },
                { typeof(CachedCookieContainer), new AuthenticationCache<CachedCookieContainer>() },
                { typeof(CachedAadAuthResult), new AuthenticationCache<CachedAadAuthResult>() },
            });

        /// <summary>
        /// Memoises the credential type detected per "host:port" string for five minutes, so
        /// repeated GetClientCredentialType calls avoid a fresh OPTIONS round trip.
        /// </summary>
        internal static LazyCache<HttpClientCredentialType> CredentialTypeCache { get; }
            = new LazyCache<HttpClientCredentialType>(TimeSpan.FromMinutes(5));

        /// <summary>
        /// Same five-minute memo per "host:port" for app proxy detection in CheckIsAadAppProxy.
        /// </summary>
        internal static LazyCache<AadAppClientInfo> AadClientInfoCache { get; }
            = new LazyCache<AadAppClientInfo>(TimeSpan.FromMinutes(5));

        /// <summary>
        /// Shared by every instance, so at most one Authenticate run (and one credential prompt)
        /// happens at a time across the process.
        /// </summary>
        private static readonly object s_authenticateLock = new object();

        #endregion PRIVATE (static)

        #region Events

        public static event AuthenticationPromptEventHandler Prompt;

        public static event AuthenticationPromptEventHandler PromptCompleted;

        #endregion Events

        #region Properties

        /// <summary>
        /// The casts cannot yield null because each key is paired with a cache of the matching
        /// generic type.
        /// </summary>
        public static AuthenticationCache<ICredentials> CredentialCache => 
            s_authenticationCaches[typeof(ICredentials)] as AuthenticationCache<ICredentials>;
        public static AuthenticationCache<CachedCookieContainer> CookieCache =>
            s_authenticationCaches[typeof(CachedCookieContainer)] as AuthenticationCache<CachedCookieContainer>;
        public static AuthenticationCache<CachedAadAuthResult> AadAuthResultCache =>
            s_authenticationCaches[typeof(CachedAadAuthResult)] as AuthenticationCache<CachedAadAuthResult>;

        /// <summary>
        /// Set only by the authentication steps below; once any of them succeeds, later steps in
        /// Authenticate are skipped.
        /// </summary>
        public bool IsAuthenticated { get; private set; }
        public Uri Path { get; }
        /// <summary>
        /// Scheme, host and port only; this is the key under which all three caches store results.
        /// </summary>
        public Uri BasePath { get; }
        public bool PathIsWebPath { get; }
        public bool IsSharePointOnline { get; }

        #endregion Properties

        #region Constructors
        /// <summary>
        /// Private, so instances are created only through EnsureAuthenticated.
        /// </summary>
        private ServiceAuthenticator(string path, IServiceClient serviceClient, bool isWebPath)
        {
            Path = new Uri(path);
            BasePath = new Uri(Path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped));

            _serviceClient = serviceClient;
            IsAuthenticated = false;
            PathIsWebPath = isWebPath;
            IsSharePointOnline = UrlUtility.IsSharePointOnline(path);

            // Credentials obtained for Path are pushed onto the service client, so a client
            // addressing a different host or port is rejected before anything is sent.
            if (!string.Equals(_serviceClient.Url.Authority, Path.Authority, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("Path Authority does not match the Service Url Authority.");
            }

            _authenticationService = new Authentication.Authentication
            {
                Url = UrlUtility.Combine(path, AuthenticationServiceRelativeUrl),
                Timeout = Timeout
            };

            _websService = new Webs.Webs
            {
                Url = UrlUtility.Combine(path, WebsServiceRelativeUrl),
                Timeout = Timeout
            };
        }

        #endregion Constructors

        #region Public

        public static void EnsureAuthenticated(string path, IServiceClient service)
        {
            EnsureAuthenticated(path, service, false);
        }

        public static void EnsureAuthenticated(string path, IServiceClient service, bool isWebPath)
        {
            // The instance is disposed right after Authenticate; its results survive through the
            // static caches and through the properties already copied onto the service client.
            using var wsa = new ServiceAuthenticator(path, service, isWebPath);
            wsa.Authenticate();
        }

        public static void ClearAuthenticationCache(IServiceClient serviceClient)
        {
            ClearAuthenticationCache(serviceClient.Url);
        }

        /// <summary>
        /// Removes entries keyed by exactly this Uri from each of the three caches; entries stored
        /// under other Uris stay.
        /// </summary>
        public static void ClearAuthenticationCache(Uri path)
        {
            foreach (var cache in s_authenticationCaches.Values.Where(cache => cache.Contains(path)))
            {
                cache.Remove(path);
            }
        }

        /// <summary>
        /// Returns true with appClientInfo left null for SharePoint Online URLs; callers get client
        /// info only for cached AAD results or a detected app proxy.
        /// </summary>
        public static bool IsAadAuth(string path, out AadAppClientInfo appClientInfo)
        {
            appClientInfo = null;
            var uri = new Uri(path);

            if (UrlUtility.IsSharePointOnline(uri))
            {
                return true;
            }
            else
            {
                var cachedAadAuthResult = AadAuthResultCache[(Uri)uri];
                var aadAppAuthResult = cachedAadAuthResult?.AuthResult;

                if (aadAppAuthResult != null)
                {
                    // A scope such as "api/.default" stands for all of the app's permissions, so
                    // when one exists it is used alone instead of the full scope list.
                    var scope = aadAppAuthResult.Scopes.FirstOrDefault(s => s.EndsWith("/.default", StringComparison.OrdinalIgnoreCase));
                    var scopes = !string.IsNullOrWhiteSpace(scope) ? new[] { scope } : aadAppAuthResult.Scopes;
                    appClientInfo = new AadAppClientInfo(aadAppAuthResult.Authority, scopes, aadAppAuthResult.AppInfo);
                    return true;
                }
                else
                {
                    // No cached result: probe the server, which may send an OPTIONS request unless
                    // the per-host memo already holds an answer.
                    return CheckIsAadAppProxy(uri, out appClientInfo);
                }
            }
        }


        /// <summary>
        /// Returns true only on a 200 from either probe. A 401 to the OPTIONS request returns false
        /// at once. Any other outcome, including a 3xx that comes back without an exception because
        /// redirects are off, falls through to a GET of the site API.
        /// </summary>
        public static bool CheckIsAuthenticated(string path, ICredentials credentials = null, CookieContainer cookies = null,
            string authorizationHeader = null)
        {
            // First try an OPTIONS request to path.
            HttpWebResponse response = null;
            try
            {
                var request = CreateOptionsRequest(path);
                request.Credentials = credentials;
                request.CookieContainer = cookies;
                if (!string.IsNullOrWhiteSpace(authorizationHeader))
                {
                    request.Headers[HttpRequestHeader.Authorization] = authorizationHeader;
                }

                response = (HttpWebResponse)request.GetResponse();
                if (response.StatusCode == HttpStatusCode.OK)
                {
                    return true;
                }
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse responseNon200 && responseNon200.StatusCode == HttpStatusCode.Unauthorized)
            {
                // The error response must be closed here, or the connection stays held.
                responseNon200.Close();
                return false;
            }
            catch (Exception ex)
            {
                // non-200 response that isn't unauthorized
                (ex as WebException)?.Response?.Close();
            }
            finally
            {
                response?.Close();
                response = null;
            }

            // If OPTIONS request fails, fall back on HTTP request to site endpoint
            try
            {
                // This URL uses only scheme and server, so it checks access to the root site
                // whatever path was given.
                var request = CreateAuthCheckRequest(path);
                request.Credentials = credentials;
                request.CookieContainer = cookies;
                if (!string.IsNullOrWhiteSpace(authorizationHeader))
                {
                    request.Headers[HttpRequestHeader.Authorization] = authorizationHeader;
                }

                response = (HttpWebResponse)request.GetResponse();
                return response.StatusCode == HttpStatusCode.OK;
            }
            catch (Exception ex)
            {
                (ex as WebException)?.Response?.Close();
                return false;
            }
            finally
            {
                response?.Close();
            }
        }

        #endregion Public

        #region Static
        private static bool CheckIsAadAppProxy(Uri path, out AadAppClientInfo appClientProxyInfo)
        {
            var serverName = path.GetComponents(UriComponents.StrongAuthority, UriFormat.SafeUnescaped);

            appClientProxyInfo = AadClientInfoCache.AddOrGetExisting(serverName, () =>
            {
                try
                {
                    using var response = CreateOptionsRequest(path.ToString()).GetResponse() as HttpWebResponse;

                    if (response != null && IsAadAppProxyAuthResponse(response, out var proxyInfo))
                    {
                        return proxyInfo;
                    }
                }
                catch (Exception ex)
                {
                    // error response from server, not AAD
                    (ex as WebException)?.Response?.Close();
                }

                return null;
            });

            // True only when the probe, or the memo, produced client info.
            return appClientProxyInfo != null;
        }

        public static HttpClientCredentialType GetClientCredentialType(string path)
        {
            var uri = new Uri(path);
            var serverName = uri.GetComponents(UriComponents.StrongAuthority, UriFormat.SafeUnescaped);

            return CredentialTypeCache.AddOrGetExisting(serverName, () =>
            {
                return FetchClientCredentialType(path);
            });
        }

        /// <summary>
        /// Any reply that is not a WebException means no challenge, so None. The credential type is
        /// read only from a 401 challenge's WWW-Authenticate values.
        /// </summary>
        private static HttpClientCredentialType FetchClientCredentialType(string path)
        {
            try
            {
                CreateOptionsRequest(path).GetResponse().Close();
                return HttpClientCredentialType.None;
            }
            catch (WebException ex)
            {
                using var webResponse = ex.Response as HttpWebResponse;

                // Timeouts, DNS failures and non-401 errors all count as None rather than
                // propagating.
                if (webResponse == null || webResponse.StatusCode != HttpStatusCode.Unauthorized)
                {
                    return HttpClientCredentialType.None;
                }

                // Negotiate and NTLM match whole header values only; Basic matches by its leading
                // scheme name, since it usually carries parameters such as "realm=...".
                var authSchemes = webResponse.Headers.GetValues("WWW-Authenticate");

                // Checked in order of preference: a challenge offering both "Negotiate" and "NTLM"
                // yields Windows.
                if (authSchemes == null)
                {
                    return HttpClientCredentialType.None;
                }
                else if (authSchemes.Contains("Negotiate"))
                {
                    return HttpClientCredentialType.Windows;
                }
                else if (authSchemes.Contains("NTLM"))
                {
                    return HttpClientCredentialType.Ntlm;
                }
                else if (authSchemes.Any(s => s.StartsWith("Basic", StringComparison.OrdinalIgnoreCase)))
                {
                    return HttpClientCredentialType.Basic;
                }
                else
                {
                    return HttpClientCredentialType.None;
                }
            }
        }

        /// <summary>
        /// Redirects are disabled so that a 302 to a login page is seen by the caller instead of
        /// being followed.
        /// </summary>
        private static HttpWebRequest CreateOptionsRequest(string path)
        {
            var request = (HttpWebRequest)WebRequest.Create(path);

            request.AllowAutoRedirect = false;
            request.Method = "OPTIONS";
            request.Timeout = Timeout;

            return request;
        }

        private static HttpWebRequest CreateAuthCheckRequest(string path)
        {
            var uri = new Uri(path);
            var request = (HttpWebRequest)WebRequest.Create(
                uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped) +
                "/_api/site?$select=Id");

            request.AllowAutoRedirect = false;
            request.Method = "GET";
            request.Accept = "application/json;odata=nometadata";
            request.Timeout = Timeout;

            return request;
        }

        /// <summary>
        /// Handle of the window the credential prompt should attach to; reset to zero each time a
        /// prompt completes.
        /// </summary>
        public static IntPtr PromptWindowHandle { get; set; } = IntPtr.Zero;

        public static void RaisePromptEvent()
        {
            Prompt?.Invoke();
        }

        /// <summary>
        /// The handle is cleared before listeners run, so they already see the reset value.
        /// </summary>
        internal static void RaisePromptCompletedEvent()
        {
            PromptWindowHandle = IntPtr.Zero;
            PromptCompleted?.Invoke();
        }

        #endregion Static
        #region Private

        /// <summary>
        /// Order matters. Cached results are tried first; then AAD for SharePoint Online; otherwise
        /// the server's SOAP-reported mode, with failures of that call interpreted from the HTTP
        /// status. ServicePool.EnsurePath runs only if no exception escaped.
        /// </summary>
        private void Authenticate()
        {
            // ensure only one auth instance is ever executed at a time to prevent multiple prompts
            // this is a hammer to accomplish this, but gets the job done safely and synchronously.
            lock (s_authenticateLock)
            {
                // Without a registered AAD handler, SharePoint Online falls into the generic path
                // below like any other server.
                if (IsSharePointOnline && AadAuthentication.IsRegistered)
                {
                    AuthenticateFromCache();

                    if (!IsAuthenticated)
                    {
                        AadAuthentication.Authenticate(this);

                        // Assumes AadAuthentication.Authenticate throws on failure. No auth result
                        // is passed, so this branch refreshes only credential and cookie caches,
                        // not the AAD result cache.
                        IsAuthenticated = true;
                        UpdateAuthenticationCache();
                    }
                }
                else
                {
                    try
                    {
                        AuthenticateFromCache();

                        if (!IsAuthenticated)
                        {
                            // Calls the Authentication SOAP service; if that request itself is
                            // refused, the WebException handler below decides from the status code
                            // instead.
                            var mode = GetAuthenticationMode();
                            AuthenticateInternal(mode);
                        }
                    }
                    catch (WebException exception)
                    {
                        // A protocol error carries the server's reply, so its status code can
                        // still drive the choice of authentication method.
                        if (exception.Status == WebExceptionStatus.ProtocolError && exception.Response != null)
                        {
                            using var response = (HttpWebResponse)exception.Response;
                            // A 302 to an AAD login with the proxy app header means an app proxy
                            // stands in front of the server.
                            if (IsAadAppProxyAuthResponse(response, out var appProxyInfo))
                            {
                                var authResult = AadAuthentication.AuthenticateAadAppProxy(this, appProxyInfo);

                                IsAuthenticated = true;
                                UpdateAuthenticationCache(authResult);
                            }
                            else
                            {
                                AuthenticateInternal(response);
                            }
                        }
                        else if (exception.Status == WebExceptionStatus.NameResolutionFailure)
                        {
                            // Translates DNS and timeout failures into this library's own
                            // exception types; all other failures are rethrown unchanged.
                            throw new ServiceNotFoundException();
                        }
                        else if (exception.Status == WebExceptionStatus.Timeout)
                        {
                            throw new ServiceTimeOutException();
                        }
                        else
                        {
                            throw;
                        }
                    }
                }

                // Still inside the lock, so the pool is updated only after authentication
                // succeeds.
                ServicePool.EnsurePath(this);
            }
        }

        /// <summary>
        /// True only for a 302 carrying an x-ms-proxy-app-id header whose Location points at an AAD
        /// login endpoint.
        /// </summary>
        private static bool IsAadAppProxyAuthResponse(HttpWebResponse response, out AadAppClientInfo appProxyInfo)
        {
            appProxyInfo = null;

            if (response.StatusCode == HttpStatusCode.Found && response.Headers["x-ms-proxy-app-id"] != null)
            {
                var location = response.Headers["Location"];


                if (location != null && UrlUtility.IsAadLoginEndpoint(location))
                {
                    var locationUrl = new Uri(location);
                    var tenantId = string.Join("/", locationUrl.GetLeftPart(UriPartial.Authority), locationUrl.Segments[1]);
                    var appInfo = new AadAppInfo(response.Headers["x-ms-proxy-app-id"]);
                    // The single scope requested is the proxy app's client id followed by
                    // "/.default".
                    appProxyInfo = new AadAppClientInfo(tenantId, new[] { appInfo.ClientId + "/.default" }, appInfo);
                }
            }

            return appProxyInfo != null;
        }

        /// <summary>
        /// Applies every cached result found for BasePath, so credentials, cookies and a bearer
        /// header may all be set together; any single hit marks the instance authenticated.
        /// </summary>
        private void AuthenticateFromCache()
        {
            if (IsAuthenticated)
            {
                return;
            }

            if (CredentialCache.Contains(BasePath))
            {
                Credentials = CredentialCache[BasePath];
                IsAuthenticated = true;
            }
            if (CookieCache.Contains(BasePath))
            {
                // A cookie container whose state has changed since it was cached is ignored here.
                if (!CookieCache[BasePath].HasChanged)
                {
                    var cachedCookieContainer = CookieCache[BasePath];
                    CookieContainer = cachedCookieContainer.Container;
                    IsAuthenticated = true;
                    Logging.writeInformation(string.Format("Found {0} cookies in cache for '{1}'.", CookieContainer.Count, BasePath));
                }
            }

            if (AadAuthResultCache.Contains(BasePath))
            {
                AuthorizationHeader = AadAuthResultCache[BasePath].AuthorizationHeader;
                IsAuthenticated = true;
            }
        }

        #region Authentication

        /// <summary>
        /// Maps the status of a refused Authentication service call to a method: 401 means Windows,
        /// 302 or 307 means Forms, 200 means no login is needed.
        /// </summary>
        private void AuthenticateInternal(HttpWebResponse response)
        {
            if (Path != null && response.ResponseUri != null) {
                Logging.writeInformation("AuthenticateInternal status code = " + response.StatusCode + " Path = " + Path.OriginalString + " ResponseUri: " + response.ResponseUri.OriginalString);
            } else {
                Logging.writeInformation("AuthenticateInternal status code = " + response.StatusCode + ". Path and response Uri unknown.");
            }
            switch (response.StatusCode)
            {
                case HttpStatusCode.Unauthorized:
                    AuthenticateInternal(AuthenticationMode.Windows);
                    break;

                case HttpStatusCode.Found:
                case HttpStatusCode.TemporaryRedirect:
                    AuthenticateInternal(AuthenticationMode.Forms);
                    break;

                // Marks success without touching the caches, so the next authenticator probes
                // again.
                case HttpStatusCode.OK:
                    IsAuthenticated = true;
                    break;

                // A 407 sets the default proxy's credentials to the process's default network
                // credentials, then reruns the whole sequence. The lock is re-entrant, so the
                // nested Authenticate call does not block on it.
                case HttpStatusCode.ProxyAuthenticationRequired:
                    WebRequest.DefaultWebProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                    Authenticate();
                    break;

                // Any other status, such as 500, ends with
                // AuthenticationModeNotSupportedException.
                default:
                    throw new AuthenticationModeNotSupportedException();
            }
        }

        /// <summary>
        /// Expects the called handler to throw on failure, since success is recorded
        /// unconditionally after the switch.
        /// </summary>
        private void AuthenticateInternal(AuthenticationMode mode)
        {
            Logging.writeInformation(string.Format("AuthenticateInternal mode: {0}", mode));
            switch (mode)
            {
                case AuthenticationMode.Windows:
                    WindowsAuthentication.Authenticate(this);
                    break;

                // A mode of None is handled by the Forms path as well.
                case AuthenticationMode.None:
                case AuthenticationMode.Forms:
                    FormsAuthentication.Authenticate(this);
                    break;

                default:
                    throw new AuthenticationModeNotSupportedException();
            }

            IsAuthenticated = true;
            UpdateAuthenticationCache();
        }

        /// <summary>
        /// Stores each result type only when present. The AAD result is stored only together with a
        /// non-blank authorization header, so callers without an auth result never update that
        /// cache.
        /// </summary>
        private void UpdateAuthenticationCache(AadAuthResult authResult = null)
        {
            if (Credentials != null)
            {
                CredentialCache[BasePath] = Credentials;
            }
            if (CookieContainer != null)
            {
                // FYI, comparing cookie container objects just compares references
                // and does not compare the state.. as of 2.3.1 is not updated for changed state of same object
                // Thus creating new copy of CookieContainer with Load() method.
                CookieCache[BasePath] = CachedCookieContainer.Load(BasePath, CookieContainer);
            }
            if (!string.IsNullOrWhiteSpace(AuthorizationHeader) && authResult != null)
            {
                AadAuthResultCache[BasePath] = CachedAadAuthResult.Load(authResult);
            }
        }

        /// <summary>
        /// Asks the Authentication SOAP service, at the site path, which authentication mode the
        /// web uses.
        /// </summary>
        internal AuthenticationMode GetAuthenticationMode()
        {
            return _authenticationService.Mode();
        }

        /// <summary>
        /// Forms login through the same SOAP service; cookies it returns land in the shared
        /// CookieContainer set on that proxy.
        /// </summary>
        internal LoginResult Login(string username, string password)
        {
            return _authenticationService.Login(username, password);
        }

        /// <summary>
        /// Resolves the web URL for Path through the Webs service. If that call throws, it falls
        /// back to cutting the path at its third slash.
        /// </summary>
        internal string GetWebUrl()
        {
            try
            {
                // A literal "#" would end the URL at the fragment, so it is sent encoded as "%23".
                return _websService.WebUrlFromPageUrl(Path.ToString().Replace("#", HttpUtility.UrlEncode("#")));
            }
            catch (Exception ex)
            {
                Logging.writeInformation(string.Format("Exception resolving WebUrl {0}. {1}", Path, ex));

                // path must include minimum "http(s)://server/web/" to resolve web url...
                // there must be three slashes, so find the third and assume that's the web
                var slashIndexes = Path.ToString()
                    .Select((x, y) => new { Letter = x, Index = y })
                    .Where(letter => letter.Letter == '/')
                    .ToList();

                return Path.ToString().Substring(0, slashIndexes[2].Index);
            }
        }

        /// <summary>
        /// Carries the instance's current Credentials and CookieContainer, so those must be set
        /// before calling. Redirects are off so that the caller sees a 302 from the page.
        /// </summary>
        internal HttpWebRequest CreateAuthenticateRequest(Uri authUri)
        {
            var webRequest = (HttpWebRequest) WebRequest.Create(authUri);
            webRequest.AllowAutoRedirect = false;
            webRequest.Method = "GET";
            webRequest.Timeout = Timeout;
            webRequest.Credentials = Credentials;
            webRequest.CookieContainer = CookieContainer;

            return webRequest;
        }

        /// <summary>
        /// Requests the authenticate page and closes the reply, whose status and headers stay
        /// readable. A failing status such as 401 surfaces as a WebException to the caller.
        /// </summary>
        internal HttpWebResponse GetAuthenticateResponse()
        {
            HttpWebResponse response = null;
            try
            {
                response = (HttpWebResponse)CreateAuthenticateRequest(new Uri(BasePath, AuthenticatePageRelativeUrl)).GetResponse();
            }
            finally
            {
                response?.Close(); // close original response
            }

            // Returns the first reply unless its Location ends with the "/_layouts/15/" page; a
            // missing Location also returns the first reply.
            if (!(response.Headers[HttpResponseHeader.Location]?
                .EndsWith(Authenticate15PageRelativeUrl, StringComparison.OrdinalIgnoreCase) ?? false))
                return response;

            // SharePoint 2019 return a 302 to aunthenticate.aspx, but 15 supports 200.
            try
            {
                // A single manual hop to the versioned page; its reply is returned even if it
                // redirects again.
                response = (HttpWebResponse)CreateAuthenticateRequest(new Uri(BasePath, Authenticate15PageRelativeUrl)).GetResponse();
            }
            finally
            {
                response.Close(); // close original response
            }

            return response;
        }

        #endregion Authentication

        #endregion Private
        #region IWebResource

        /// <summary>
        /// Each setter fans the value out to the service client and both SOAP proxies, so every
        /// request made for this site shares the same credentials, cookies and header.
        /// </summary>
        public ICredentials Credentials {
            get { return _credentials; }
            set
            {
                _credentials = value;
                _serviceClient.Credentials = value;
                _authenticationService.Credentials = value;
                _websService.Credentials = value;
            }
        }

        public CookieContainer CookieContainer {
            get { return _cookieContainer; }
            set
            {
                _cookieContainer = value;
                _serviceClient.CookieContainer = value;
                _authenticationService.CookieContainer = value;
                _websService.CookieContainer = value;
            }
        }

        public string AuthorizationHeader {
            get { return _authorizationHeader; }
            set
            {
                _authorizationHeader = value;
                _serviceClient.AuthorizationHeader = value;
                _authenticationService.AuthorizationHeader = value;
                _websService.AuthorizationHeader = value;
            }
        }

        #endregion IWebResource
        #region Disposable

        /// <summary>
        /// Disposes only the two SOAP proxies this instance created; the service client belongs to
        /// the caller and stays open.
        /// </summary>
        public void Dispose()
        {
            _authenticationService?.Dispose();
            _websService?.Dispose();
        }

        #endregion Disposable
    }
}
