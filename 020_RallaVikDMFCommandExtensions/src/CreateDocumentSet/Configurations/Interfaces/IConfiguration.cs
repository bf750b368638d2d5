using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations.Interfaces
{
    public interface IConfiguration<T> where T : IListConfiguration
    {
        string MenuLabel { get; set; }

        List<T> SiteConfiguration { get; set; }
    }

    /// <summary>
    /// The numbering list of a site: where it is and how its numbers are formed.
    /// </summary>
    public interface IListConfiguration
    {
        string Site { get; set; }

        string ListUrl { get; set; }

        string ListDisplayName { get; set; }

        string ListNoColumn { get; set; }

        string ListPrefix { get; set; }

        string ListSuffix { get; set; }

        string ListNumPosition { get; set; }
    }

    public interface IDocSetConfiguration
    {
        string DocSetContentType { get; set; }

        string DocSetNameColumn { get; set; }

        string DocSetNumberColumn { get; set; }
    }
}
