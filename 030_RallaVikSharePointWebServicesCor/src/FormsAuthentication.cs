/*
 * Signs a ServiceAuthenticator in to a forms- or claims-based SharePoint site and stores the
 * resulting cookies on it. Authenticate first tries the cookies held by the claims prompt
 * provider's cookie provider by requesting the site's authenticate page. If that fails, it runs
 * the registered claims prompt on a separate STA thread and waits for it. It then raises the
 * prompt-completed event and verifies the returned cookies before assigning them. ClearCache
 * empties the shared cookie cache and service pool.
 */
using System;
using System.Linq;
using System.Threading;
using System.Net;
using System.Security.Authentication;
using System.Web.Services.Protocols;
using RallaVik.SharePoint.WebServices.Core;
using System.Web;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class FormsAuthentication
    {
        public static void ClearCache() {
            ServiceAuthenticator.CookieCache.Clear();
            ServicePool.ClearServices();
        }
        public static void Authenticate(ServiceAuthenticator wsa) {
            try {
                if (AuthenticateInternetCookies(wsa)) {
                    return;
                }
                CookieContainer authCookieContainer = null;
                // SetApartmentState must be called before Start. Join blocks until the prompt
                // returns, so authCookieContainer is read only after the thread has written it.
                Thread promptThread = new Thread(delegate () {
                    try {
                        if (CredentialProviders.RegisteredCredentialPromptProviders != null) {
                            if (CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.ClaimsPrompt] != null) {
                                authCookieContainer = (CookieContainer)CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.ClaimsPrompt].GetCredentials(wsa);
                            } else
                                throw new Exception($"No Forms or Claims-based credential prompt providers are registered.");
                        }
                        else
                            throw new Exception($"No Forms or Claims-based credential prompt providers are registered.");
                    } catch {
                        // Any failure here, including an unregistered provider, leaves the
                        // container null, which becomes the AuthenticationException below.
                        authCookieContainer = null;
                    }
                    return;
                });
                promptThread.SetApartmentState(ApartmentState.STA);
                promptThread.Start();
                promptThread.Join();
                // Raised whether the prompt succeeded or failed.
                ServiceAuthenticator.RaisePromptCompletedEvent();
                if (authCookieContainer == null)
                    throw new AuthenticationException($"Unable to sign in.");
                else {
                   // Cookies are checked against Path for web paths and BasePath otherwise. They
                   // are assigned only after the check passes.
                   if (!ServiceAuthenticator.CheckIsAuthenticated(wsa.PathIsWebPath ? wsa.Path.ToString() : wsa.BasePath.ToString(), null, authCookieContainer, null))
                        throw new AuthenticationException($"Unable to sign in.");
                    else
                        wsa.CookieContainer = authCookieContainer;
                }

            } catch (Exception) {
                throw;
            }
        }
        /// <summary>
        /// Returns true only when the existing cookies already authenticate. Any exception, such as
        /// a missing provider, an error status or a timeout, yields false, so Authenticate falls
        /// back to prompting.
        /// </summary>
        static bool AuthenticateInternetCookies(ServiceAuthenticator wsa) {
            HttpWebResponse response = null;
            try {
                HttpWebRequest req = null;
                if (wsa.PathIsWebPath)
                    req = (HttpWebRequest)HttpWebRequest.Create(string.Format("{0}/{1}", wsa.Path.ToString().TrimEnd('/'), $"/_layouts/authenticate.aspx".TrimStart('/')));
                else
                    req = (HttpWebRequest)HttpWebRequest.Create(string.Format("{0}/{1}", wsa.BasePath.ToString().TrimEnd('/'), $"/_layouts/authenticate.aspx".TrimStart('/')));
                req.AllowAutoRedirect = true;
                req.Timeout = ServiceAuthenticator.Timeout;
                req.Method = "GET";
                req.CookieContainer = CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.ClaimsPrompt].CookieProvider.GetCookieContainer(wsa.BasePath.ToString());
                response = (HttpWebResponse)req.GetResponse();
                // Checks the query of the final URL after redirects, unescaped, URL-decoded and
                // lowercased. If it still names the authenticate page, the cookies were not
                // accepted.
                if (!HttpUtility.UrlDecode(GetQueryUnescaped(response.ResponseUri)).ToLower().Contains($"/_layouts/authenticate.aspx")) {
                    wsa.CookieContainer = req.CookieContainer;
                    return true;
                }
                return false;
            } catch (Exception) {
                return false;
            } finally {
                if (response != null) response.Close();
            }
        }
        static string GetQueryUnescaped(Uri path) {
            return path.GetComponents(UriComponents.Query, UriFormat.Unescaped);
        }
    }
}
