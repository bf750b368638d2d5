/*
 * Small helpers that build URLs and read booleans and GUIDs, returning defaults instead of failing
 * on bad bool or GUID input.
 */
using System;
using System.Linq;

namespace RallaVik.SharePoint.Types
{
    public static class ConversionUtils
    {

        public static string JoinSiteAndRelativeURL(string siteurl, string serverrelative)
        {
            try
            {
                var chars = siteurl.Select((x, y) => new { Letter = x, Index = y }).Where(letter => letter.Letter == '/').ToList();
                if (chars.Count >= 3)
                {
                    siteurl = siteurl.Substring(0, chars[2].Index + 1);
                }
                siteurl = siteurl.Trim(new char[] { '/' }) + "/" + serverrelative.TrimStart(new char[] { '/' });
                return siteurl;
            }
            catch (Exception ex)
            {
                throw ex;
            }


        }

        public static bool safeBoolParse(string value)
        {
            bool result;
            if (Boolean.TryParse(value, out result))
                return result;

            return false;
        }

        public static Guid safeGuidCreator(string value)
        {
            try
            {
                return new System.Guid(value);
            }
            catch
            {
                // Any null or malformed input yields Guid.Empty.
                return Guid.Empty;
            }
        }
    }
}
