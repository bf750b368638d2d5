/*
 * Extends the DMF web service client so each instance uses a per-server request timeout and web
 * service relative path. These come from a supplied server entry, or from a server looked up by
 * the authority of the URL. Any failure during this setup is logged and swallowed, and the base
 * client's defaults stay in place. A static helper fetches a bearer token for a host by blocking
 * on a silent sign-in request.
 */
using System;
using System.ServiceModel;
using DMFUtilities;
using RallaVik.SharePoint.WebServices.DMF;

namespace RallaVik.DMF.LocalService.Service
{
    public class DMFServiceWrapper : RallaVik.SharePoint.WebServices.DMF.DMFService
    {
        /// <summary>A bearer token for the SharePoint host (the server's AAD sign-in, silently); null when not signed in.</summary>
        internal static string GetAccessToken(string webUrl, string host) =>
            Identity.AadAuthenticationManager.AcquireTokenSilentAsync(webUrl, new[] { $"https://{host}/.default" }).GetAwaiter().GetResult()?.AccessToken;

        /// <summary>
        /// timeoutmultiplier scales the server's timeout: a timeout of 100000 with multiplier 3
        /// gives 300000. Without a server argument, one is looked up from the authority of path.
        /// </summary>
        public DMFServiceWrapper(string path, RallaVik.DMF.ServiceTypes.Server server = null, int timeoutmultiplier = 1) : base(path)
        {
            try
            {
                if (server != null)
                {
                    Timeout = server.timeout * timeoutmultiplier;
                    // Normalizes to exactly one leading slash, so "svc" and "//svc" both become
                    // "/svc".
                    serviceRelPath = "/" + server.webServicePath.TrimStart(new[] { '/' });
                }
                else
                {
                    var s = RallaVik.DMF.LocalService.Utilities.ServerUtils.GetServer(new Uri(DMFStringProcessing.GetPathAuthority(path)));
                    // No server is configured for this authority, so Timeout and serviceRelPath
                    // keep the base class values.
                    if (s == null) return;
                    server = s;
                    Timeout = server.timeout * timeoutmultiplier;
                    serviceRelPath = "/" + server.webServicePath.TrimStart(new[] { '/' });
                }
            }
            catch (Exception)
            {
                // Reached for any exception, for example a path whose authority cannot form a Uri.
                // The properties set so far keep their values.
                Trace.WriteError("Setting web service URL failed. Defaulting to base functionality provided by WSS and SharePoint Foundation");
            }
        }

        /// <summary>
        /// Unlike the first constructor, this one passes explicit credentials to the base and
        /// applies the server timeout unscaled.
        /// </summary>
        public DMFServiceWrapper(string serverPath, System.Net.ICredentials creds, RallaVik.DMF.ServiceTypes.Server server) : base(serverPath, creds)
        {
            try
            {
                if (server != null)
                {
                    Timeout = server.timeout;
                    // Only one leading slash is checked for here. A path already starting with '/'
                    // is kept as it is, including extra slashes, and any other path gets one
                    // prepended.
                    if (server.webServicePath.StartsWith("/"))
                    {
                        serviceRelPath = server.webServicePath;
                    }
                    else
                    {
                        serviceRelPath = "/" + server.webServicePath;
                    }
                }
                else
                {
                    // Resolves the server from the authority of path separately for the timeout
                    // and again for the web service path.
                    Timeout = RallaVik.DMF.LocalService.Utilities.ServerUtils.GetServer(new Uri(DMFStringProcessing.GetPathAuthority(path))).timeout;
                    if (RallaVik.DMF.LocalService.Utilities.ServerUtils.GetServer(new Uri(DMFStringProcessing.GetPathAuthority(path))).webServicePath.StartsWith("/"))
                    {
                        serviceRelPath = RallaVik.DMF.LocalService.Utilities.ServerUtils.GetServer(new Uri(DMFStringProcessing.GetPathAuthority(path))).webServicePath;
                    }
                    else
                    {
                        serviceRelPath = "/" + RallaVik.DMF.LocalService.Utilities.ServerUtils.GetServer(new Uri(DMFStringProcessing.GetPathAuthority(path))).webServicePath;
                    }
                }
            }
            catch (Exception)
            {
                Trace.WriteError("Setting web service URL failed. Defaulting to base functionality provided by WSS and SharePoint Foundation");
            }
        }
    }
}
