/*
 * Declares the per-email record for predictive filing: file and entry identifiers, existing and
 * new tag ids, save destination details, a rule-match flag and read-only email properties.
 */
namespace RallaVik.DMF.Extensibility.PEF
{
    public interface IOutlookData
    {
        string FileName { get; set; }
        string EntryId { get; set; }
        string ExistingTagId { get; set; }
        string NewTagId { get; set; }
        string UrlDisplayName { get; set; }
        string WebAppUrl { get; set; }
        string SavedLibraryName { get; set; }
        string SavedLocation { get; set; }
        bool HasRuleMatch { get; set; }
        IEmailProperties EmailProperties { get; }

        /// <summary>
        /// Tag operations take a tracking server for create and delete, while replace works on a
        /// file name and both tags.
        /// </summary>
        string CreateEmailTag(string itemsXml, string trackingServer);

        string ReplaceEmailTag(string fileName, string newMvTag, string oldMvTag, bool hasExistingTag);

        void DeleteEmailTag(string mvTag, string trackingServer);
    }
}
