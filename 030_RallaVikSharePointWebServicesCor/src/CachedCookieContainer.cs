/*
 * Tracks whether the auth cookies for one URI have changed since a snapshot. Setting Container
 * stores the container and records its current auth cookie values; HasChanged computes them again
 * and compares the two sets. CheckIsAuthenticated adopts a client's container only when
 * ServiceAuthenticator accepts it. A container with no cookies records an empty set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class CachedCookieContainer
    {
        private CookieContainer _Container;
        private Uri _Uri;
        private HashSet<string> _OriginalAuthCookies;
        private readonly HashSet<string> _NoAuthCookies = new HashSet<string>();

        private const string FedAuthCookieName = "FedAuth";
        private const string rtFaCookieName = "rtFa";
        private const string id_crlCookieName = "SPOIDCRL";

        private CachedCookieContainer() { }

        /// <summary>
        /// _Uri is assigned before Container because the Container setter reads _Uri while taking
        /// the snapshot; in the other order GetCookies would get a null URI once the container
        /// holds cookies.
        /// </summary>
        public static CachedCookieContainer Load(Uri uri, CookieContainer container) =>
            new CachedCookieContainer
            {
                _Uri = uri,
                Container = container,
            };

        /// <summary>
        /// Checks the service client's cookies and on success adopts that container, which retakes
        /// the snapshot used by HasChanged.
        /// </summary>
        public bool CheckIsAuthenticated(string path, IServiceClient serviceClient)
        {
            if (ServiceAuthenticator.CheckIsAuthenticated(
                path, 
                null, 
                serviceClient.CookieContainer,
                null))
            {
                Container = serviceClient.CookieContainer;
                return true;
            }
            return false;
        }

        public CookieContainer Container
        {
            get => _Container;
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }

                _Container = value;
                _OriginalAuthCookies = GetAuthCookies();
            }
        }

        public bool HasChanged
        {
            get
            {
                var currentAuthCookies = GetAuthCookies();
                // Only values are compared, without regard to order or duplicates: a refreshed
                // FedAuth value counts as a change, while a renamed cookie with the same value
                // does not.
                return !_OriginalAuthCookies.SetEquals(currentAuthCookies);
            }
        }

        private HashSet<string> GetAuthCookies()
        {
            // Count covers cookies for every domain, so a container holding only other hosts'
            // cookies takes this branch and gets an empty set from GetCookies.
            if (_Container.Count > 0)
            {
                HashSet<string> authCookies = null;

                if (IsSharePointOnline())
                {
                    // When UrlUtility reports SharePoint Online, only the SPOIDCRL, FedAuth and
                    // rtFa cookies count; otherwise every cookie sent to _Uri counts.
                    authCookies = new HashSet<string>(
                        _Container.GetCookies(_Uri).Cast<Cookie>()
                        .Where(c => c.Name == id_crlCookieName || c.Name == FedAuthCookieName || c.Name == rtFaCookieName)
                        .Select(c => c.Value)
                    );
                }
                else
                {
                    authCookies = new HashSet<string>(
                        _Container.GetCookies(_Uri).Cast<Cookie>()
                        .Select(c => c.Value)
                    );
                }

                return authCookies;
            }
            else
            {
                return _NoAuthCookies; // empty HashSet
            }
        }

        private bool IsSharePointOnline() => UrlUtility.IsSharePointOnline(_Uri);
    }
}
