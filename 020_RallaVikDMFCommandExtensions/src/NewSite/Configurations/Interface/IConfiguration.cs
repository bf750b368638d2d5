using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.NewSite.Configurations.Interface
{
    public interface IConfiguration<T> where T : IListConfiguration
    {
        string MenuLabel { get; set; }

        List<T> SiteConfiguration { get; set; }
    }

    /// <summary>
    /// A site configuration that applies to the site collections whose URL starts with SiteCollectionUrl, with its
    /// numbering list.
    /// </summary>
    public interface IListConfiguration
    {
        string SiteCollectionUrl { get; set; }

        string ListUrl { get; set; }

        string ListDisplayName { get; set; }

        string ListNoColumn { get; set; }

        string ListPrefix { get; set; }

        string ListSuffix { get; set; }

        string ListNumPosition { get; set; }
    }
}
