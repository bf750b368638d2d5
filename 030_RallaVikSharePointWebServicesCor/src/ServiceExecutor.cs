/*
 * Runs a caller-supplied service call and, when the failure or the response suggests the client's
 * authentication has lapsed, clears or rechecks cached authentication and calls it again. The
 * asynchronous path only clears the cache and reinvokes the function, sharing one
 * TaskCompletionSource across attempts with an isRetry flag so it retries once at most. The
 * synchronous path calls ServiceAuthenticator.EnsureAuthenticated before calling again. Both paths
 * look for three triggers: an exception that ShouldRetryAuthentication accepts, a 302 to an AAD
 * login endpoint while an authorization header is set, and a changed cached cookie container that
 * fails its authentication check. ServiceAuthenticator.CookieCache, keyed by the client URL, is
 * the shared state.
 */
using System;
using System.Linq;
using System.Web.Services.Protocols;
using System.Net;
using System.ServiceModel;
using System.Net.Http;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Executes service calls and retries them once when the server requires the client to authenticate again.
    /// </summary>
    public static class ServiceExecutor
    {
        /// <summary>
        /// Adapts a plain Func&lt;Task&gt; to the generic overload by completing a
        /// Task&lt;object&gt; with null. On a fault it forwards only the first inner exception, so
        /// an awaiting caller sees that exception rather than an AggregateException.
        /// </summary>
        public static Task ExecuteAsync(string path, IServiceClient serviceClient, Func<Task> func, bool isWebPath = false)
        {
            return ExecuteAsync(path, serviceClient, () =>
            {
                var tcs = new TaskCompletionSource<object>();
                // Continuations run on TaskScheduler.Default, so completion never posts back to
                // the caller's synchronization context.
                func().ContinueWith(task =>
                {
                    if (task.IsFaulted)
                        tcs.SetException(task.Exception.InnerException);
                    else if (task.IsCanceled)
                        tcs.SetCanceled();
                    else
                        tcs.SetResult(null);
                }, TaskScheduler.Default);
                return tcs.Task;
            }, isWebPath);
        }

        public static Task<T> ExecuteAsync<T>(string path, IServiceClient serviceClient, Func<Task<T>> func, bool isWebPath = false)
        {
            // A new completion source is created here and passed to every attempt. isRetry starts
            // false, which allows exactly one retry.
            return ExecuteAsync(path, serviceClient, func, isWebPath, new TaskCompletionSource<T>(), false);
        }

        /// <summary>
        /// Each attempt attaches a continuation to func(). A retry re-enters with the same tcs and
        /// isRetry set to true, so the second attempt's outcome completes the task that the caller
        /// already holds. The recursive call's return value is the same tcs.Task and is ignored.
        /// </summary>
        private static Task<T> ExecuteAsync<T>(string path, IServiceClient serviceClient, Func<Task<T>> func, bool isWebPath, TaskCompletionSource<T> tcs, bool isRetry)
        {
            func().ContinueWith(task =>
            {
                Exception innerException = task.Exception;
                if (task.IsFaulted)
                {
                    innerException = task.Exception.InnerException;
                    WebException webException = null;
                    // Unlike the synchronous catch block, this list includes HttpRequestException,
                    // which suits HttpClient-based calls.
                    if ((innerException is WebException
                        || innerException is SoapException
                        || innerException is HttpRequestException)
                        || IsCSOMRequestException(innerException)
                        || IsWCFWebException(innerException, out webException))
                    {
                        if (!isRetry)
                        {
                            // Prefers the WebException unwrapped from a WCF
                            // CommunicationException, so status-code checks see the transport
                            // response.
                            if (ShouldRetryAuthentication(webException ?? innerException, path, serviceClient))
                            {
                                ServiceAuthenticator.ClearAuthenticationCache(serviceClient);
                                // The retry does not call EnsureAuthenticated itself. Fresh
                                // authentication can only come from whatever the supplied function
                                // does on its next run.
                                ExecuteAsync(path, serviceClient, func, isWebPath, tcs, true);
                                return;
                            }
                        }
                    }
                    // The inner exceptions are stored, so awaiting callers see the inner
                    // exception and ContinueWith callers see it wrapped.
                    tcs.SetException(task.Exception.InnerExceptions);
                }
                else if (task.IsCanceled)
                {
                    tcs.SetCanceled();
                }
                else
                {
                    if (!isRetry && !string.IsNullOrWhiteSpace(serviceClient.AuthorizationHeader) && IsRedirectResult(task.Result, out string location) && UrlUtility.IsAadLoginEndpoint(location))
                    {
                        ServiceAuthenticator.ClearAuthenticationCache(serviceClient);
                        ExecuteAsync(path, serviceClient, func, isWebPath, tcs, true);
                        return;
                    }
                    // The cookie-based retry does not clear the cache. It only reruns the call
                    // when the cached container reports HasChanged and then fails
                    // CheckIsAuthenticated.
                    if (!isRetry && serviceClient.CookieContainer is not null && ServiceAuthenticator.CookieCache.Contains(serviceClient.Url))
                    {
                        CachedCookieContainer cachedCookieContainer = ServiceAuthenticator.CookieCache[serviceClient.Url];
                        if (cachedCookieContainer.HasChanged && !cachedCookieContainer.CheckIsAuthenticated(path, serviceClient))
                        {
                            ExecuteAsync(path, serviceClient, func, isWebPath, tcs, true);
                            return;
                        }
                    }
                    // On a retry (isRetry true) both checks above are skipped, so the second
                    // attempt's result is always delivered.
                    tcs.SetResult(task.Result);
                }
            }, TaskScheduler.Default);
            return tcs.Task;
        }

        public static void Execute(string path, IServiceClient serviceClient, Action action, bool isWebPath = false)
        {
            // Wraps the action so it returns null, which sends void calls through the same retry
            // logic.
            Execute<object>(path, serviceClient, () =>
            {
                action();
                return default;
            }, isWebPath);
        }

        /// <summary>
        /// Synchronous counterpart: any success-path retry happens inside the try block, so if that
        /// retry throws, the catch block may retry once more.
        /// </summary>
        public static T Execute<T>(string path, IServiceClient serviceClient, Func<T> func, bool isWebPath = false)
        {
            try
            {
                T result = func();
                if (!string.IsNullOrWhiteSpace(serviceClient.AuthorizationHeader) && IsRedirectResult(result, out string location) && UrlUtility.IsAadLoginEndpoint(location))
                {
                    ServiceAuthenticator.ClearAuthenticationCache(serviceClient);
                    // Here the client is reauthenticated explicitly before calling func again,
                    // unlike the async path.
                    ServiceAuthenticator.EnsureAuthenticated(path, serviceClient, isWebPath);
                    result = func();
                }
                else if (serviceClient.CookieContainer is not null && ServiceAuthenticator.CookieCache.Contains(serviceClient.Url))
                {
                    CachedCookieContainer cachedCookieContainer = ServiceAuthenticator.CookieCache[serviceClient.Url];
                    if (cachedCookieContainer.HasChanged && !cachedCookieContainer.CheckIsAuthenticated(path, serviceClient))
                    {
                        // A changed cookie container that is no longer authenticated is refreshed
                        // without clearing the cache first.
                        ServiceAuthenticator.EnsureAuthenticated(path, serviceClient, isWebPath);
                        result = func();
                    }
                }
                return result;
            }
            catch (Exception ex)
            {
                WebException webException = null;
                // HttpRequestException is not listed here, so it is rethrown unless it appears
                // through another test.
                if (ex is WebException
                    || ex is SoapException
                    || IsCSOMRequestException(ex)
                    || IsWCFWebException(ex, out webException))
                {
                    if (ShouldRetryAuthentication(webException ?? ex, path, serviceClient))
                    {
                        ServiceAuthenticator.ClearAuthenticationCache(serviceClient);
                        ServiceAuthenticator.EnsureAuthenticated(path, serviceClient, isWebPath);
                        // The retry is outside the try block, so any exception it throws goes
                        // straight to the caller.
                        return func();
                    }
                }
                // throw; rethrows the original exception with its stack trace intact.
                throw;
            }
        }

        /// <summary>
        /// WCF wraps transport failures in CommunicationException. GetBaseException walks to the
        /// innermost exception, and only a WebException there counts. For example,
        /// CommunicationException wrapping a WebException returns true and hands back that
        /// WebException.
        /// </summary>
        private static bool IsWCFWebException(Exception ex, out WebException webException)
        {
            if (ex is CommunicationException)
            {
                var baseEx = ex.GetBaseException();
                if (baseEx is WebException we)
                {
                    webException = we;
                    return true;
                }
            }
            webException = default;
            return false;
        }

        /// <summary>
        /// For a protocol-error WebException with an HTTP response, it returns true in three cases:
        /// a 401, a 302 to an AAD login endpoint with an authorization header, or a 403 whose
        /// headers ask for reauthentication. A 302, 403 or 307 also returns true when the cached
        /// cookies changed and no longer authenticate. SOAP, HttpRequest and CSOM exceptions retry
        /// when ServiceAuthenticator.CheckIsAuthenticated fails. Anything else, including timeouts
        /// and other WebException statuses, returns false.
        /// </summary>
        private static bool ShouldRetryAuthentication(Exception ex, string path, IServiceClient serviceClient)
        {
            if (ex is WebException webException && webException.Response is HttpWebResponse response && webException.Status == WebExceptionStatus.ProtocolError)
            {
                if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    return true;
                }

                // A redirect to an AAD login endpoint means the authorization header was not accepted.
                if (!string.IsNullOrWhiteSpace(serviceClient.AuthorizationHeader) && IsRedirectResult(response, out string location) && UrlUtility.IsAadLoginEndpoint(location))
                {
                    return true;
                }

                if (response.StatusCode == HttpStatusCode.Forbidden && RequiresReauthentication(response))
                {
                    return true;
                }

                if (serviceClient.CookieContainer is not null && ServiceAuthenticator.CookieCache.Contains(serviceClient.Url))
                {
                    CachedCookieContainer cachedCookieContainer = ServiceAuthenticator.CookieCache[serviceClient.Url];

                    // Example: a 307 with HasChanged true retries only if CheckIsAuthenticated
                    // returns false. The same 307 with HasChanged false falls through and returns
                    // false.
                    if ((response.StatusCode == HttpStatusCode.Found && cachedCookieContainer.HasChanged)
                        || (response.StatusCode == HttpStatusCode.Forbidden && cachedCookieContainer.HasChanged)
                        || (response.StatusCode == HttpStatusCode.TemporaryRedirect && cachedCookieContainer.HasChanged))
                    {
                        return !cachedCookieContainer.CheckIsAuthenticated(path, serviceClient);
                    }
                }
            }
            else if (ex is SoapException || ex is HttpRequestException || IsCSOMRequestException(ex))
            {
                return !ServiceAuthenticator.CheckIsAuthenticated(path, serviceClient.Credentials, serviceClient.CookieContainer, serviceClient.AuthorizationHeader);
            }

            return false;
        }

        /// <summary>
        /// Looks for any of three response headers that mark the 403 as an authentication demand. A
        /// null response or header collection, or any exception while reading, gives false.
        /// </summary>
        private static bool RequiresReauthentication(HttpWebResponse response)
        {
            if (response?.Headers is null)
            {
                return false;
            }

            try
            {
                if (!string.IsNullOrEmpty(response.Headers["X-Forms_Based_Auth_Required"]))
                {
                    return true;
                }

                var error = response.Headers["X-MSDAVEXT_Error"];
                // The error code is matched as a case-insensitive substring anywhere in the header
                // value.
                if (!string.IsNullOrEmpty(error) && error.IndexOf("917656", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return true;
                }

                return !string.IsNullOrEmpty(response.Headers["X-IDCRL_AUTH_PARAMS_V1"]);
            }
            catch
            {
                return false;
            }
        }

        private static bool IsCSOMRequestException(Exception ex)
        {
            // Matching on the full type name needs no reference to the client library's assembly.
            // It matches that exact type only, not subclasses.
            return ex.GetType().FullName == "Microsoft.SharePoint.Client.ClientRequestException";
        }

        /// <summary>
        /// Only status 302 counts as a redirect. A 301 or 307, or any result type other than
        /// HttpResponseMessage or HttpWebResponse, returns false with location null. location also
        /// stays null for a 302 that has no Location header.
        /// </summary>
        private static bool IsRedirectResult<T>(T result, out string location)
        {
            bool isRedirect = false;
            location = null;
            if (result is HttpResponseMessage responseAsync)
            {
                isRedirect = responseAsync.StatusCode == HttpStatusCode.Found;
                if (isRedirect && responseAsync.Headers.TryGetValues("Location", out var headerValues))
                {
                    location = headerValues.FirstOrDefault();
                }
            }
            else if (result is HttpWebResponse response)
            {
                isRedirect = response.StatusCode == HttpStatusCode.Found;
                if (isRedirect)
                {
                    location = response.Headers[HttpResponseHeader.Location];
                }
            }
            return isRedirect;
        }
    }
}
