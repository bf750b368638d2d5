/*
 * Plain content node for a folder, with no members beyond the base tree.
 */
namespace RallaVik.DMF.PnpCore.Domain.MV
{
    public class SiteListContentFolder : SiteListContentBaseItem
    {
        public SiteListContentFolder(string name, string payloadFile) : base(name, payloadFile)
        {
        }
    }
}
