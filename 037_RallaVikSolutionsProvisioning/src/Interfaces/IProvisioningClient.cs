/*
 * The COM-visible set of provisioning operations. Three AddTo calls extend an existing list, site
 * or site collection, and six Create calls build site collections, sites, lists, teams, channels
 * and document sets; each of these returns an IResult. Lookups return arrays of languages,
 * locales, site templates and timezones. CheckLicence takes only a URL, while CheckConfiguration
 * takes no input at all.
 */
using System;
using RallaVik.Solutions.Provisioning.Interfaces;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("2535B323-FC79-4BFE-9D9F-0807B7A2F258")]
    public interface IProvisioningClient
    {
        IResult AddToList(ISpAddToList addToList);

        IResult AddToSite(ISpAddToSite addToSite);

        IResult AddToSiteCollection(ISpAddToSiteCollection addToSiteCollection);

        ILanguage[] GetLanguages();

        ILocale[] GetLocales();

        ISiteTemplate[] GetSiteTemplates();

        ITimezone[] GetTimezones();

        IResult CreateChannel(ITmChannel channel);

        IResult CreateList(ISpList list);

        IResult CreateSite(ISpSite site);

        IResult CreateSiteCollection(ISpSiteCollection siteCollection);

        IResult CreateTeam(ITmTeam team);

        IResult CreateDocumentSet(IDocumentSet documentSet);

        ILicenceCheckResult CheckLicence(string url);

        IConfigurationCheckResult CheckConfiguration();
    }
}
