using System;
using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Provide Microsoft Windows authentication support.
    /// </summary>
    public class WindowsAuthentication
    {
        #region Public Method
        /// <summary>
        /// Authenticate using default Windows or the prompted dialog box
        /// </summary>
        /// <param name="wsa">ServiceAuthenticator</param>
        public static void Authenticate(ServiceAuthenticator wsa)
        {
            if (!AuthenticateDefaultCredentials(wsa))
            {
                try
                {
                    // We must not call Authenticate(), otherwise we might run into infinite loop retry.
                    // The minimum number of password attempt is three
                    int retry = 0;
                    // Up to three prompts; a fourth pass exists only to throw once three 401
                    // replies have been seen.
                    while (retry < 4)
                    {
                        try
                        {
                            if (retry >= 3) // In case the previous calls has not been triggered, wrap up and inform user
                            {
                                throw new InvalidPasswordException();
                            }

                            // A cancelled prompt ends the loop at once with the same exception as
                            // a wrong password.
                            if (!PromptPassword(wsa))
                            {
                                throw new InvalidPasswordException();
                            }

                            wsa.GetAuthenticateResponse();
                            break;
                        }
                        catch (WebException webEx)
                        {
                            // Only a 401 counts as a failed attempt; any other web error
                            // propagates without another prompt.
                            if (IsUnauthorizedStatusCode(webEx))
                            {
                                webEx.Response.Close();
                                retry++;
                                continue;
                            }

                            throw;
                        }
                    }

                    if (retry >= 4)
                    {
                        throw new InvalidPasswordException();
                    }
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Tries the provider's default credentials without prompting. Any failure other than a web
        /// error that is not a 401 means "fall back to prompting".
        /// </summary>
        private static bool AuthenticateDefaultCredentials(ServiceAuthenticator wsa)
        {
            try
            {
                wsa.Credentials = CredentialProviders
                 .RegisteredCredentialPromptProviders[PromptTypes.WindowsPrompt]
                 .GetDefaultCredentials(wsa);

                if (wsa.Credentials == null)
                {
                    return false;
                }

                wsa.GetAuthenticateResponse();
                return true;
            }
            catch (WebException webEx)
            {
                if (IsUnauthorizedStatusCode(webEx))
                {
                    webEx.Response.Close();
                    return false;
                }

                throw;
            }
            catch (Exception)
            {
                return false;
            }
        }

        internal static bool IsUnauthorizedStatusCode(WebException ex)
        {
            return ex.Status == WebExceptionStatus.ProtocolError &&
                ex.Response != null &&
                ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Unauthorized;
        }

        /// <summary>
        /// Prompt for credentials via writen provider
        /// </summary>
        /// <param name="wsa">ServiceAuthenticator object</param>
        /// <returns>True if user provides usename, false if they don't</returns>
        public static bool PromptPassword(ServiceAuthenticator wsa)
        {
            var cc = new CredentialCache();
            NetworkCredential credentials;

            // Credential Provider registered?
            if (CredentialProviders.RegisteredCredentialPromptProviders != null &&
                CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.WindowsPrompt] != null)
            {
                // Throws InvalidCastException if the provider returns credentials that are not a
                // NetworkCredential.
                credentials = (NetworkCredential)CredentialProviders.RegisteredCredentialPromptProviders[PromptTypes.WindowsPrompt]
                .GetCredentials(wsa);
            }
            else
            {
                throw new Exception("No Windows credential prompt providers are registered.");
            }

            if (credentials == null)
            {
                return false;
            }

            // NTLM is recommended for authentication for IIS on Windows Server
            // Using the WWW-Authenticate header you can find out the structure;
            // Way for many auth. protocols: WWW-Authenticate: Negotiate, NTLM
            cc.Remove(wsa.BasePath, "Digest");
            cc.Remove(wsa.BasePath, "Basic");
            cc.Remove(wsa.BasePath, "NTLM");
            cc.Remove(wsa.BasePath, "Kerberos");

            // Registers the same credential for each scheme, so whichever the server offers in its
            // challenge gets an answer.
            cc.Add(wsa.BasePath, "Digest", credentials);
            cc.Add(wsa.BasePath, "Basic", credentials);
            cc.Add(wsa.BasePath, "NTLM", credentials);
            cc.Add(wsa.BasePath, "Kerberos", credentials);

            wsa.Credentials = cc;

            return true;
        }

        /// <summary>
        /// Saves the credentials to credentials cache.
        /// </summary>
        /// <param name="path"></param>
        /// <param name="creds"></param>
        public static void SaveCredentials(string path, ICredentials creds)
        {
            ServiceAuthenticator.CredentialCache[new Uri(path)] = creds;
        }
        #endregion
    }
}
