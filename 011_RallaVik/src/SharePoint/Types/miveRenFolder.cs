using System.Xml;

namespace RallaVik.SharePoint.Types
{
    /// <summary>
    /// A folder is just a list item object (it is actually defined as one), so when we create it we will get a miveRenList object back from the web service. 
    /// In order to make better use of inheritance principles, we allow the miveRenFolder to be itself a miveRenList object by passing that miveRenList object into
    /// the base class of this folder, as well as mapping its parameters over.
    /// </summary>
    public class miveRenFolder : miveRenList
    {
        public new miveRenFolder Clone()
        {

            // Rebuilds from the cloned list's XML, so folder URLs are copied but parentListId is
            // re-read from that XML.
            return new miveRenFolder(base.Clone().GetListXml(), fullFolderURL, siteURL);

        }

        public string fullFolderURL { get; set; }
        public string siteURL { get; set; }
        public string parentListId { get; set; }

        public string siteRelFolderURL => fullFolderURL.Substring(siteURL.Length + 1);

        public miveRenFolder(XmlNode n, string fullURL, string websiteURL) : base(n, fullURL)
        {
            fullFolderURL = fullURL;
            parentListId = n.Attributes["ID"].Value.TrimStart('{').TrimEnd('}');
            // Trailing slash is trimmed so siteRelFolderURL can skip exactly one separator
            // character.
            siteURL = websiteURL.TrimEnd('/');

        }
    }
}
