using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Prompts for or supplies the credentials (or cookies) of a registered prompt type.
    /// </summary>
    public interface ICredentialProvider
    {
        ICookieProvider CookieProvider { get; set; }
        object GetCredentials(IWebResource resource);
        ICredentials GetDefaultCredentials(IWebResource resource);
    }
}
