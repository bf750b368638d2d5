/*
 * Thrown when the server name cannot be resolved during authentication.
 */
using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    [Serializable]
    internal class ServiceNotFoundException : Exception
    {
        public ServiceNotFoundException() {}
    }
}
