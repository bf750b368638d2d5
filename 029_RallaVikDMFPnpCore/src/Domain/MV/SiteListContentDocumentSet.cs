/*
 * Content node for a document set, adding a parent content type ID and column values to the shared
 * name, payload and child tree.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContentDocumentSet : SiteListContentBaseItem
    {

        public bool HasParentContentTypeID()
        {
            return !string.IsNullOrWhiteSpace(ParentContentTypeID);
        }
        public string ParentContentTypeID { get; set; }

        public List<SiteListItemColumn> Columns { get; set; }

        public SiteListContentDocumentSet(string name, string parentContentTypeID, string payloadFile, List<SiteListItemColumn> columns) : base(name, payloadFile)
        {
            ParentContentTypeID = parentContentTypeID;
            // A null column list becomes an empty one, so Columns is non-null right after
            // construction.
            Columns = columns ?? new List<SiteListItemColumn>();
        }
    }
}
