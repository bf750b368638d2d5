/*
 * Flags enum naming provisionable component kinds, each a distinct power of two so kinds combine
 * bitwise; for example, Site | SiteFeature is 16 + 32 = 48.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("278EEE11-C2BA-487E-813F-3B6625CA2638")]
    [Flags]
    public enum ProvisionedComponentType
    {
        None = 0,
        WebApplication = 1,
        HubSite = 2,

        SiteCollection = 4,
        SiteCollectionFeature = 8,

        Site = 16,
        SiteFeature = 32,

        Library = 64,
        List = 128,
        Folder = 256,
        DocumentSet = 512,

        Team = 1024,
        Group = 2048,
        Channel = 4096,

        TermGroup = 8192,
        TermSet = 16384,
        Term = 32768,

        SiteColumn = 65536,
        ContentType = 131072,
        User = 262144,
        SharePointGroup = 524288,
        Permission = 1048576,

        /// <summary>
        /// All ORs the twenty-one non-None flags, 1 through 1048576, giving 2^21 - 1 = 2097151. Any
        /// new member must be added here as well.
        /// </summary>
        All = WebApplication |
                HubSite |
                SiteCollection | SiteCollectionFeature |
                Site | SiteFeature |
                Library | List | Folder | DocumentSet |
                Team | Group | Channel |
                TermGroup | TermSet | Term |
                SiteColumn | ContentType | User | SharePointGroup | Permission

    }
}
