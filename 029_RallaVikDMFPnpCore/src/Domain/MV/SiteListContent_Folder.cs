/*
 * Folder list-content item whose constructor hands name and payload file unchanged to the base.
 */
using RallaVik.DMF.PnpCore.Worker;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContent_Folder : SiteListContent_BaseItem
    {
        public SiteListContent_Folder(string name, string payloadFile)
            : base(name, payloadFile)
        {
        }
    }
}
