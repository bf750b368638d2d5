/*
 * Document set entry in a list's content tree. It keeps the base item's name, payload file and
 * child dictionaries, and adds the content type it derives from and the column values to set on
 * it.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContent_DocumentSet : SiteListContent_BaseItem
    {
        public bool Has_ParentContentTypeID()
        {
            return string.IsNullOrWhiteSpace(ParentContentTypeID) == false;
        }

        public string ParentContentTypeID { get; set; }
        public List<SiteListItem_Column> Columns { get; set; } = new List<SiteListItem_Column>();

        public SiteListContent_DocumentSet(string name, string parentContentTypeID, string payloadFile,
            List<SiteListItem_Column> columns) : base(name, payloadFile)
        {
            ParentContentTypeID = parentContentTypeID;
            Columns = columns;
        }
    }
}
