using System;
using Microsoft.Identity.Client;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Raised around an interactive Azure AD sign-in; a handler may do the sign-in itself and set
    /// Result, or mark it Handled.
    /// </summary>
    public class AadSignInEventArgs : EventArgs
    {
        public AadSignInEventArgs(object provider, IPublicClientApplication publicClientApplication, string[] scopes)
        {
            Provider = provider;
            PublicClientApplication = publicClientApplication;
            Scopes = scopes;
        }

        public object Provider { get; }
        public IPublicClientApplication PublicClientApplication { get; }
        public string[] Scopes { get; }
        public bool Handled { get; set; }
        public IntPtr ParentWindow { get; set; }
        public AuthenticationResult Result { get; set; }
        public bool HasResult => Result != null;
    }
}
