// Stand-in for Microsoft.SharePoint.Client.ClientRequestException (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class ClientRequestException : Exception
    {
        public ClientRequestException() { }

        public ClientRequestException(string message) : base(message) { }

        public ClientRequestException(string message, Exception innerException) : base(message, innerException) { }
    }
}
