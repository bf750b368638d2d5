using System;
using System.Net;
using System.Text;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class WindowsCookieProvider : ICookieProvider
    {
        private const int INTERNET_COOKIE_HTTPONLY = 0x00002000;
        /// <summary>
        /// The first call uses a 512 character buffer; if it is too small, nMaxSize holds the
        /// needed size and the call is retried once with that size.
        /// </summary>
        public string GetCookie(string url)
        {
            int nMaxSize = 512;
            StringBuilder cookieData = new StringBuilder(nMaxSize);
            // The HttpOnly flag is included so cookies hidden from scripts are returned as well.
            if (!NativeMethods.InternetGetCookieEx(url, null, cookieData, ref nMaxSize, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero))
            {
                if (nMaxSize < 0)
                {
                    return null;
                }

                cookieData = new StringBuilder(nMaxSize);

                if (!NativeMethods.InternetGetCookieEx(url, null, cookieData, ref nMaxSize, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero))
                {
                    return null;
                }
            }

            return cookieData.ToString();
        }

        public CookieContainer GetCookieContainer(string url)
        {
            Uri uri = new Uri(new Uri(url), "/"); // Just root for now.
            string cookieText = GetCookie(uri.ToString()); // It uses a specific string Uri overload. Don't pass the Uri itself.
            // No cookies for the root gives null, not an empty container.
            if (string.IsNullOrEmpty(cookieText))
            {
                return null;
            }

            // I got an exception with a semicolon. Not sure if it was for every itteration of the cookie set.
            // Not sure what the official standard is on cookie setting and delimiters.
            // Comma worked, so I'll be changing those.
            // Even the cookie properties may need changing.
            StringBuilder commaText = new StringBuilder(cookieText);
            // Semicolon separators are turned into commas, because SetCookies reads a comma
            // separated list; "a=1; b=2" becomes "a=1,b=2".
            commaText.Replace("; ", ",");
            commaText.Replace(";", ",");
            cookieText = commaText.ToString();
            CookieContainer container = new System.Net.CookieContainer();
            container.SetCookies(uri, cookieText);

            // While we are here, log the cookies that were set.
            foreach (var foundCookie in container.GetCookies(uri))
            {
                RallaVik.SharePoint.WebServices.Core.Logging.writeInformation($"Cookie {((Cookie)foundCookie).Name} for {uri.OriginalString} expires {((Cookie)foundCookie).Expires.ToString()}");
            }

            return container;
        }
    }
}
