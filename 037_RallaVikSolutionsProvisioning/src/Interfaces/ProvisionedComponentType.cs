/*
 * Bit flags for kinds of provisioned component. Each member below All sets a single bit, so values
 * can be combined; for example, Site | SiteFeature gives 0x10 | 0x20 = 0x30.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Flags]
    [ComVisible(true)]
    [Guid("278EEE11-C2BA-487E-813F-3B6625CA2638")]
    public enum ProvisionedComponentType
    {
        None = 0x0,

        WebApplication = 0x1,

        HubSite = 0x2,

        SiteCollection = 0x4,

        SiteCollectionFeature = 0x8,

        Site = 0x10,

        SiteFeature = 0x20,

        Library = 0x40,

        List = 0x80,

        Folder = 0x100,
        
        DocumentSet = 0x200,

        Team = 0x400,

        Group = 0x800,

        Channel = 0x1000,

        TermGroup = 0x2000,

        TermSet = 0x4000,

        Term = 0x8000,

        SiteColumn = 0x10000,

        ContentType = 0x20000,

        User = 0x40000,

        SharePointGroup = 0x80000,

        Permission = 0x100000,

        /// <summary>
        /// 0x1FFFFF sets the low 21 bits, one for each member from WebApplication (0x1) to
        /// Permission (0x100000).
        /// </summary>
        All = 0x1FFFFF
    }
}
