using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// RallaVik Extensibility Manifest Components can have the following types.
    /// </summary>
    [ComVisible(true)]
    [Flags]
    [Guid("278EEE11-C2BA-487E-813F-3B6625CA2638")]
    public enum ProvisionedComponentType
    {
        /// <summary>
        /// No type.
        /// </summary>
        None = 0,
        /// <summary>
        /// WebApplication
        /// </summary>
        WebApplication = 1 << 0,
        /// <summary>
        /// Hub Site.
        /// </summary>
        HubSite = 1 << 1,
        /// <summary>
        /// Site Collection.
        /// </summary>
        SiteCollection = 1 << 2,
        /// <summary>
        /// Site Collection Feature that needs deployed with a site collection.
        /// </summary>
        SiteCollectionFeature = 1 << 3,
        /// <summary>
        /// Site.
        /// </summary>
        Site = 1 << 4,
        /// <summary>
        /// Site Feature that needs deployed with a Site.
        /// </summary>
        SiteFeature = 1 << 5,
        /// <summary>
        /// Library.
        /// </summary>
        Library = 1 << 6,
        /// <summary>
        /// Each kind owns one bit, so kinds can be combined and tested with bitwise operations.
        /// </summary>
        List = 1 << 7,
        /// <summary>
        /// Folder.
        /// </summary>
        Folder = 1 << 8,
        /// <summary>
        /// A DocumentSet.
        /// </summary>
        DocumentSet = 1 << 9,

        /// <summary>
        /// Team, Group and Channel take bits 10 to 12. A new kind needs the next unused bit, here 1
        /// &lt;&lt; 21, and must also be added to All.
        /// </summary>
        Team = 1 << 10,
        Group = 1 << 11,
        Channel = 1 << 12,

        /// <summary>
        /// Term Group.
        /// </summary>
        TermGroup = 1 << 13,
        /// <summary>
        /// TermSet.
        /// </summary>
        TermSet = 1 << 14,
        /// <summary>
        /// Term.
        /// </summary>
        Term = 1 << 15,

        /// <summary>
        /// SiteColumn.
        /// </summary>
        SiteColumn = 1 << 16,
        /// <summary>
        /// ContentType.
        /// </summary>
        ContentType = 1 << 17,

        /// <summary>
        /// User is 1 &lt;&lt; 18 = 262144. All ORs bits 0 to 20, giving (1 &lt;&lt; 21) - 1 =
        /// 2097151.
        /// </summary>
        User = 1 << 18,
        /// <summary>
        /// SharePointGroup.
        /// </summary>
        SharePointGroup = 1 << 19,

        /// <summary>
        /// Permission.
        /// </summary>
        Permission = 1 << 20,

        /// <summary>
        /// All types.
        /// </summary>
        All = WebApplication | HubSite | SiteCollection | SiteCollectionFeature |
              Site | SiteFeature | Library | List | Folder | DocumentSet |
              Team | Group | Channel |
              TermGroup | TermSet | Term |
              SiteColumn | ContentType | User | SharePointGroup | Permission,
    }
}
