using System;
using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// A SharePoint location being signed in to, and the sign-in state it carries.
    /// </summary>
    public interface IWebResource
    {
        Uri Path { get; }
        Uri BasePath { get; }
        bool PathIsWebPath { get; }
        ICredentials Credentials { get; set; }
        CookieContainer CookieContainer { get; set; }
        string AuthorizationHeader { get; set; }
    }
}
