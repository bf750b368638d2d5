// Stand-in for Microsoft.SharePoint.Client.ServerException (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class ServerException : Exception
    {
        public ServerException(string message, string serverErrorTypeName) : base(message)
        {
            ServerErrorTypeName = serverErrorTypeName;
        }

        public string ServerErrorTypeName { get; }
    }
}
