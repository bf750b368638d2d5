using System.Net;

namespace RallaVik.SharePoint.WebServices.Core
{
    public interface ICookieProvider
    {
        CookieContainer GetCookieContainer(string url);
    }
}
