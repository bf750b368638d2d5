/*
 * Exception raised when a server's authentication mode or response status is unsupported.
 */
using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    [Serializable]
    internal class AuthenticationModeNotSupportedException : Exception
    {
        public AuthenticationModeNotSupportedException()
        {
        }
    }
}
