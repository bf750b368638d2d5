/*
 * Static factory that hands out ClientContext instances built by the core type of the same name.
 * The static constructor calls CredentialProviderUtility.EnsureProviders before the first Create
 * runs.
 */
namespace RallaVik.DMF.Interop
{
    using Microsoft.SharePoint.Client;
    using RallaVik.DMF.Interop.Internal;
    using RallaVik.SharePoint.WebServices.Core;
    using System;

    public static class miveRenClientContext
    {
        static miveRenClientContext()
        {
            CredentialProviderUtility.EnsureProviders();
        }

        public static ClientContext Create(string webFullUrl)
        {
            // The overloads without a flag pass false for formDigestHandlingEnabled; the string
            // and Uri forms otherwise behave alike.
            return new RallaVik.SharePoint.WebServices.Core.miveRenClientContext(webFullUrl, false);
        }

        public static ClientContext Create(Uri webFullUrl)
        {
            return new RallaVik.SharePoint.WebServices.Core.miveRenClientContext(webFullUrl, false);
        }

        public static ClientContext Create(string webFullUrl, bool formDigestHandlingEnabled)
        {
            return new RallaVik.SharePoint.WebServices.Core.miveRenClientContext(webFullUrl, formDigestHandlingEnabled);
        }

        public static ClientContext Create(Uri webFullUrl, bool formDigestHandlingEnabled)
        {
            return new RallaVik.SharePoint.WebServices.Core.miveRenClientContext(webFullUrl, formDigestHandlingEnabled);
        }
    }
}
