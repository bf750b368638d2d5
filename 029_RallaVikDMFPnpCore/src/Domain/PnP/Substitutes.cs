/*
 * An internal lowercase token naming the site collection term group.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    internal struct Substitutes
    {
        public const String SiteCollectionTermGroupName = "sitecollectiontermgroupname";
    }
}
