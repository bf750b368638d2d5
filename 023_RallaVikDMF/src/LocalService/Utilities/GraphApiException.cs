using System;
using System.Net;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// Thrown by <see cref="GraphApiClient"/> when the Graph API returns a non-2xx status.
    /// </summary>
    public sealed class GraphApiException : Exception
    {
        public HttpStatusCode StatusCode { get; }
        public string ErrorCode { get; }
        /// <summary>
        /// errorCode may be null when Graph returned no parsable error envelope.
        /// </summary>
        public GraphApiException(HttpStatusCode statusCode, string errorCode, string message)
            : base(message)
        {
            StatusCode = statusCode;
            ErrorCode = errorCode;
        }
    }
}
