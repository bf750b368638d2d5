/*
 * Thrown when an authentication request to the server times out.
 */
using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    [Serializable]
    internal class ServiceTimeOutException : Exception
    {
        public ServiceTimeOutException() {}
    }
}
