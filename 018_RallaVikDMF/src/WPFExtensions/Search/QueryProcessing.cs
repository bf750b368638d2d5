using System.Collections.Generic;
using System.Linq;
using System.Security;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    /// Turns a search mask into the query the local service sends: a SharePoint search query packet
    /// (urn:Microsoft.Search.Query) holding a full-text SQL statement, and the keyword (KQL)
    /// restriction the REST search adds for the application filter.
    /// </summary>
    public static class QueryProcessing
    {
        public static string ToSQL(string serverLocation, SearchMask mask)
        {
            var fields = mask.SelectedFields.Keys.ToList();
            if (!fields.Contains("Title")) fields.Insert(0, "Title");
            if (!fields.Contains("Path")) fields.Add("Path");

            var where = new List<string>
            {
                string.IsNullOrEmpty(mask.WhereQuery) ? "(\"IsDocument\" = 1)" : "(" + mask.WhereQuery + ")"
            };
            if (!string.IsNullOrEmpty(mask.scope) && mask.scope != "All Sites")
                where.Add("(\"scope\" = '" + Quote(mask.scope) + "')");
            if (!string.IsNullOrWhiteSpace(mask.Location))
                where.Add("(\"SITE\" = '" + Quote(mask.Location.TrimEnd('/')) + "')");
            if (mask.UseApplicationFilter && !mask.IgnoreFileTypeQuery && mask.FileTypes != null && mask.FileTypes.Count > 0)
                where.Add("(" + string.Join(" OR ", mask.FileTypes.Select(t => "\"FileExtension\" = '" + Quote(t.TrimStart('.')) + "'")) + ")");
            foreach (ISearchControlDefinition control in mask.Controls ?? new List<ISearchControlDefinition>())
            {
                if (!control.HasValue()) continue;
                var sql = control.ToSQL();
                if (!string.IsNullOrWhiteSpace(sql))
                    where.Add(sql.Trim());
            }

            var order = mask.Sort == "write+" ? "\"Write\" ASC" : mask.Sort == "write-" ? "\"Write\" DESC" : "\"Rank\" DESC";
            var statement = "SELECT " + string.Join(",", fields.Select(f => "\"" + f + "\"")) + " FROM Scope() WHERE "
                            + string.Join(" AND ", where) + " ORDER BY " + order;

            return "<QueryPacket xmlns=\"urn:Microsoft.Search.Query\" Revision=\"1000\"><Query domain=\"QDomain\">"
                   + "<SupportedFormats><Format>urn:Microsoft.Search.Response.Document.Document</Format></SupportedFormats>"
                   + "<Context><QueryText language=\"en-US\" type=\"MSSQLFT\">" + SecurityElement.Escape(statement) + "</QueryText></Context>"
                   + "<Range><StartAt>" + (mask.StartRow + 1) + "</StartAt></Range>"
                   + "<EnableStemming>" + mask.EnableStemming.ToString().ToLowerInvariant() + "</EnableStemming>"
                   + "<TrimDuplicates>" + mask.TrimDuplicates.ToString().ToLowerInvariant() + "</TrimDuplicates>"
                   + "</Query></QueryPacket>";
        }

        /// <summary>
        /// The file-type restriction of the mask as a keyword group, e.g. " (FileExtension:docx OR
        /// FileExtension:pdf)"; empty when file types are ignored or none are set.
        /// </summary>
        public static string GetApplicationKeywordQuery(bool isFromOutlookSearchDialog, string domainFriendlyName,
            List<string> fileTypes, bool ignoreFileTypeQuery)
        {
            if (ignoreFileTypeQuery || fileTypes == null || fileTypes.Count == 0)
                return string.Empty;
            return " (" + string.Join(" OR ", fileTypes.Select(t => "FileExtension:" + t.TrimStart('.'))) + ")";
        }

        private static string Quote(string s)
        {
            return s.Replace("'", "''");
        }
    }
}
