/*
 * Combines REST probes from HttpClientHelper and CSOM calls from CsomHelper into SharePoint-level
 * answers: whether a site, site collection or library still exists, what version and template a
 * site has, who the current user is and which hub sites are registered. Existence checks fall back
 * step by step: first the full URL, then the path beneath the resolved site collection root, and
 * for libraries finally the title. Matching the .sharepoint.com domain in a URL marks it as
 * SharePoint Online, which decides how version detection and login decoding proceed. Failures are
 * rewrapped as ProvisioningException carrying the method name and arguments.
 */
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.Rest;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class SharePointHelper
    {
        /// <summary>
        /// Domain suffixes matched case-insensitively anywhere in a URL to detect SharePoint Online
        /// and OneDrive hosts and to build the admin host.
        /// </summary>
        private const string Office365SharePointDomain = ".sharepoint.com";
        private const string Office365AdminSubDomain = "-admin";
        private const string Office365AdminDomain = "-admin.sharepoint.com";
        private const string Office365OneDriveSubDomain = "-my";
        private const string Office365OneDriveDomain = "-my.sharepoint.com";

        /// <summary>
        /// Delegates to HttpClientHelper.DoesSiteExist, so a 403 also counts as existing. Errors
        /// arrive wrapped twice, with this message in front of the helper's.
        /// </summary>
        public static bool DoesSiteCollectionExist(HttpClientHelper httpClientHelper, string url)
        {
            try
            {
                return httpClientHelper.DoesSiteExist(url);
            }
            catch (Exception ex)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(url:'" + url + "') failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// segmentUrl appears only in the error message and plays no part in the checks.
        /// </summary>
        public static bool DoesSiteExist(HttpClientHelper httpClientHelper, string fullUrl, string parentSiteUrl, string segmentUrl)
        {
            try
            {
                // Most generic case to retrieve the site by URL directly
                if (httpClientHelper.DoesSiteExist(fullUrl))
                {
                    return true;
                }

                // If that failed, root web may be still there but list/library removed so let's check after that.
                var siteCollectionUrl = GetRootWebUrl(httpClientHelper, parentSiteUrl);
                var listServerRelativeUrl = GetServerRelativeUrl(siteCollectionUrl, fullUrl);

                // Check by list's full URL as site may be still there but list removed.
                return httpClientHelper.DoesLibraryExist(siteCollectionUrl, listServerRelativeUrl);
            }
            catch (Exception ex)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(fullUrl:'" + fullUrl + "', parentSiteUrl='" + parentSiteUrl + "', segmentUrl='" + segmentUrl + "') failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Returns whether the list/library exists.
        /// 
        /// Checks by URL and by title because they may have different titles now, but there could be reused URLs.
        /// </summary>
        /// <param name="httpClientHelper">HTTP request helper.</param>
        /// <param name="listTitle">List title to check.</param>
        /// <param name="listUrl">Full URL to the library.</param>
        /// <param name="siteUrl">URL to the site.</param>
        public static bool DoesLibraryExist(HttpClientHelper httpClientHelper, string listTitle, string listUrl, string siteUrl)
        {
            try
            {
                // URL still exists in the site.
                if (httpClientHelper.DoesSiteExist(listUrl))
                {
                    return true;
                }

                // If list URL check failed, resolve the site collection of the site.
                var siteCollectionUrl = GetRootWebUrl(httpClientHelper, siteUrl);

                // The prefix is stripped only if listUrl contains the root URL with the same
                // casing. Each probe that returns false hands on to the next, ending with a title
                // lookup against siteUrl itself rather than the root. A probe that throws on an
                // unexpected status ends the whole check with an exception.
                var serverRelativeUrl = GetServerRelativeUrl(siteCollectionUrl, listUrl);

                // Check by URL path as site may still be there but list removed.
                if (httpClientHelper.DoesLibraryExist(siteCollectionUrl, serverRelativeUrl))
                {
                    return true;
                }

                // So list full URL and root site may be missing, but let's check the list by its title.
                return httpClientHelper.DoesLibraryTitleExist(siteUrl, listTitle);
            }
            catch (Exception ex)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name +
                    "(listTitle='" + listTitle + "', listUrl='" + listUrl + "', siteUrl='" + siteUrl + "') failed. " +
                    ex.Message, ex);
            }
        }

        /// <summary>
        /// Delegates directly to GetSiteCollectionUrl, so any status other than 200 throws from
        /// there.
        /// </summary>
        internal static string GetRootWebUrl(HttpClientHelper httpClientHelper, string url)
        {
            return httpClientHelper.GetSiteCollectionUrl(url);
        }

        public static bool IsOffice365SharePoint(string url)
        {
            // A substring match, so the domain is found anywhere in the string, including the
            // path.
            return url.IndexOf(Office365SharePointDomain, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public static bool IsOffice365OneDrive(string url)
        {
            return url.IndexOf(Office365OneDriveDomain, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public static string GetOffice365SharePointAdminUrl(string url)
        {
            var dotStartIndex = IsOffice365OneDrive(url)
            ? url.IndexOf(Office365OneDriveDomain, StringComparison.OrdinalIgnoreCase)
            : url.IndexOf(Office365SharePointDomain, StringComparison.OrdinalIgnoreCase);

            // -1 means no domain was found and 0 means nothing precedes it, leaving no tenant
            // name, so both cases are rejected.
            if (dotStartIndex < 1)
            {
                throw new ArgumentException(MethodBase.GetCurrentMethod().Name + "('" + url + "') failed. As the '" + url + "' is not an Office 365 tenant.");
            }

            return url.Substring(0, dotStartIndex) + Office365AdminDomain;
        }

        public static bool IsMicrosoftTeamsSiteCollection(CsomHelper csomHelper, string siteCollectionUrl)
        {
            try
            {
                // URLs outside SharePoint Online return false without a CSOM round trip.
                if (!IsOffice365SharePoint(siteCollectionUrl))
                {
                    return false;
                }

                return IsMicrosoftTeamsSite(csomHelper.GetSiteWebTemplate(siteCollectionUrl, null));
            }
            catch (Exception ex)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Template names compare case-insensitively. A null template throws
        /// NullReferenceException, which callers such as IsMicrosoftTeamsSiteCollection rewrap.
        /// </summary>
        internal static bool IsMicrosoftTeamsSite(string webTemplate)
        {
            return webTemplate.Equals("GROUP", StringComparison.OrdinalIgnoreCase);
        }

        internal static bool IsCommunicationsSite(string webTemplate)
        {
            return webTemplate.Equals("SITEPAGEPUBLISHING", StringComparison.OrdinalIgnoreCase);
        }

        internal static bool IsPersonalSpaceSite(string webTemplate)
        {
            return webTemplate.Equals("SPSPERS", StringComparison.OrdinalIgnoreCase);
        }

        internal static bool IsClassicTeamSite(string webTemplateNameAndConfigurationId)
        {
            // Expects the template name with its configuration suffix, so STS#0 matches but STS
            // alone or STS#1 does not.
            return webTemplateNameAndConfigurationId.Equals("STS#0", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// SharePoint Online is decided from the URL alone. On-premises servers are classified by
        /// the server library version that CSOM reports.
        /// </summary>
        public static SpVersionType GetSharePointVersion(CsomHelper csomHelper, string siteUrl)
        {
            try
            {
                // Don't bother detecting the build if we are on Office 365.
                if (IsOffice365SharePoint(siteUrl))
                {
                    return SpVersionType.SPOnline;
                }

                // On-premises deployments
                CsomSharePointLibraryVersion csomSharePointLibraryVersion = csomHelper.GetSharePointServerLibraryVersion(siteUrl);

                switch (csomSharePointLibraryVersion.Major)
                {
                    case 15:
                        return SpVersionType.SP2013;
                    case 16:
                        // Major version 16 is split by build: 10336 maps to SP2016, and 10337 or
                        // later maps to SP2019.
                        return csomSharePointLibraryVersion.Build < 10337
                            ? SpVersionType.SP2016
                            : SpVersionType.SP2019;
                    default:
                        // This is thrown inside the try, so callers receive it as the inner
                        // exception of a ProvisioningException.
                        throw new ArgumentException(String.Format(
                            "SharePoint major version {0} is not supported by OfficeDevPnPCore.",
                            csomSharePointLibraryVersion.Major));
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + ex.Message, ex);
            }
        }
        /// <summary>
        /// On SharePoint Online the claims login is split into its prefix and account name, and a
        /// login without the membership marker throws rather than returning an undecoded user.
        /// On-premises logins are passed whole to the single-argument SpUser constructor.
        /// </summary>
        public static SpUser GetCurrentUser(CsomHelper csomHelper, string webAppUrl)
        {
            try
            {
                if (IsOffice365SharePoint(webAppUrl))
                {
                    CsomUser csomUser = csomHelper.GetCurrentUser(webAppUrl);

                    string decodedLoginName;
                    SpClaim spClaim;
                    if (TryDecodeClaimSharePointOnlineLoginName(csomUser.LoginName, out decodedLoginName, out spClaim))
                    {
                        return new SpUser(csomUser.LoginName, decodedLoginName, spClaim);
                    }

                    throw new ProvisioningException(
                        "Failed to decode SharePoint Online account with login name of '" + csomUser.LoginName + "'.");
                }
                else
                {
                    return new SpUser(csomHelper.GetCurrentUser(webAppUrl).LoginName);
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(webAppUrl:'" + webAppUrl + "') failed. " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Marker that ends the claims prefix in SharePoint Online login names; the text after it
        /// is the account name.
        /// </summary>
        private const string Office365ClaimsMembership = "|membership|";
        private static bool TryDecodeClaimSharePointOnlineLoginName(string login, out string decodedLoginName, out SpClaim spClaim)
        {
            if (string.IsNullOrWhiteSpace(login))
            {
                decodedLoginName = null;
                spClaim = null;
                return false;
            }

            if (login.Contains(Office365ClaimsMembership))
            {
                // Splits just after the first marker: i:0#.f|membership|alias gives the claim
                // prefix i:0#.f|membership| and the name alias.
                var lastIndex = login.IndexOf(Office365ClaimsMembership) + Office365ClaimsMembership.Length;

                decodedLoginName = login.Substring(lastIndex);
                spClaim = new SpClaim(login.Substring(0, lastIndex));

                return true;
            }
            else
            {
                decodedLoginName = null;
                spClaim = null;
                return false;
            }
        }

        internal static string SpVersionTypeToString(SpVersionType spVersionType)
        {
            switch (spVersionType)
            {
                case SpVersionType.SP2013:
                    return "2013";
                case SpVersionType.SP2016:
                    return "2016";
                case SpVersionType.SP2019:
                    return "2019";
                case SpVersionType.SPOnline:
                    return "Online";
                default:
                    throw new ArgumentException(String.Format("Unknown SharePoint Version Type encountered in {0}(spVersionType:'{1}').", MethodBase.GetCurrentMethod().Name, spVersionType));
            }
        }

        /// <summary>
        /// Unknown scopes map to the text Unknown instead of throwing, unlike
        /// SpVersionTypeToString.
        /// </summary>
        internal static string SpScopeToString(SpScope spScope)
        {
            switch (spScope)
            {
                case SpScope.SiteList:
                    return "Library / List";
                case SpScope.Site:
                    return "Site";
                case SpScope.SiteCollection:
                    return "Site Collection";
                case SpScope.WebApplication:
                    return "Web Application";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// The case-sensitive Replace removes every occurrence of the root URL. Surrounding slashes
        /// are then trimmed and percent-escapes decoded, so %20 becomes a space.
        /// </summary>
        private static string GetServerRelativeUrl(string siteCollectionUrl, string fullUrl)
        {
            return Uri.UnescapeDataString(fullUrl.Replace(siteCollectionUrl, string.Empty).Trim('/'));
        }

        /// <summary>
        /// Fetches the raw hub-site list over REST and maps it to SpHubSite, skipping null entries
        /// and entries that fail the ID or URL checks below.
        /// </summary>
        internal static List<SpHubSite> GetHubSites(HttpClientHelper httpClientHelper, string webApplicationUrl)
        {
            var restHubSites = httpClientHelper.GetHubSites(webApplicationUrl);

            var spHubSites = new List<SpHubSite>();
            foreach (var restHubSite in restHubSites)
            {
                // Dismiss Default or Empty Hub Site
                if (restHubSite != null && !string.IsNullOrWhiteSpace(restHubSite.ID) && !restHubSite.ID.Equals("00000000-0000-0000-0000-000000000000"))
                {
                    // An entry also needs a non-blank SiteUrl, because that becomes the hub site's
                    // Url.
                    if (restHubSite != null && !string.IsNullOrWhiteSpace(restHubSite.SiteUrl))
                    {
                        // Copies each field across under the same name, except that SiteUrl
                        // becomes Url.
                        spHubSites.Add(new SpHubSite
                        {
                            Url = restHubSite.SiteUrl
                        ,
                            Description = restHubSite.Description
                        ,
                            ID = restHubSite.ID
                        ,
                            LogoUrl = restHubSite.LogoUrl
                        ,
                            ParentHubSiteId = restHubSite.ParentHubSiteId
                        ,
                            SiteDesignId = restHubSite.SiteDesignId
                        ,
                            SiteId = restHubSite.SiteId
                        ,
                            Targets = restHubSite.Targets
                        ,
                            TenantInstanceId = restHubSite.TenantInstanceId
                        ,
                            Title = restHubSite.Title
                        });
                    }
                }
            }

            return spHubSites;
        }
    }
}
