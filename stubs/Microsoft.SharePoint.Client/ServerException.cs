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

namespace Microsoft.SharePoint.Client
{
    public class ServerObjectNullReferenceException : Exception
    {
        public ServerObjectNullReferenceException() : base("The object specified does not belong to a list.")
        {
        }
    }

    public class InvalidQueryExpressionException : Exception
    {
        public InvalidQueryExpressionException(string message) : base(message)
        {
        }
    }
}
