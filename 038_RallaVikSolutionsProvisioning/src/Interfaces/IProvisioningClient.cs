/*
 * COM-visible entry points for the provisioning operations. Each of the nine methods takes one
 * request interface describing a list, site, site collection, team, channel or document set, and
 * returns an IResult.
 */
using RallaVik.Solutions.Provisioning.Interfaces;
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("2535B323-FC79-4BFE-9D9F-0807B7A2F258")]
    [ComVisible(true)]
    public interface IProvisioningClient
    {
        IResult AddToList(ISpAddToList addToList);
        IResult AddToSite(ISpAddToSite addToSite);
        IResult AddToSiteCollection(ISpAddToSiteCollection addToSiteCollection);
        IResult CreateChannel(ITmChannel channel);
        IResult CreateList(ISpList list);
        IResult CreateSite(ISpSite site);
        IResult CreateSiteCollection(ISpSiteCollection siteCollection);
        IResult CreateTeam(ITmTeam team);
        IResult CreateDocumentSet(IDocumentSet documentSet);
    }
}
