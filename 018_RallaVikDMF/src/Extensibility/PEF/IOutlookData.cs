/*
 * Declares the COM-visible per-email record for email filing. It holds subject, file name, entry
 * id, existing and new tag ids, tracking-tag XML, and saved and suggested locations. Its methods
 * create, replace, remove, restore and delete tags, with a tracking server where one is taken, and
 * most of them take and return plain strings.
 */
using System.Runtime.InteropServices;
namespace RallaVik.DMF.Extensibility.PEF
{
    [ComVisible(true)]
    [Guid("9636C4F3-CB9E-49CF-83F0-A0B67D2F479A")]
    public interface IOutlookData
    {
        string Subject { get; set; }
        string FileName { get; set; }
        string EntryId { get; set; }
        string ExistingTagId { get; set; }
        string NewTagId { get; set; }
        string TrackingTagXML { get; set; }
        string UrlDisplayName { get; set; }
        string WebAppUrl { get; set; }
        string SavedLibraryName { get; set; }
        string SavedLocation { get; set; }
        bool HasRuleMatch { get; set; }
        System.Collections.Generic.IDictionary<string, string> SuggestedLocations { get; set; }
        bool ShowSuggestedLocations { get; set; }
        IEmailProperties EmailProperties { get; }
        bool ReplaceInvalidTagLocation { get; set; }
        bool IsExistingTagIdInvalid { get; set; }
        bool RetainExistingPEFLocation { get; set; }
        object Clone();
        System.Collections.Generic.IDictionary<string, string> SetOutlookDataProperties(string fieldCondition);
        string CreateEmailTag(string itemsXml, string trackingServer);
        string GetExistingTagForSubject();
        string GetNewTagForSubject();
        string ReplaceEmailTag(string fileName, string newMvTag, string oldMvTag, bool hasExistingTag);
        string RemoveExistingEmailTag(string fileName, string mvTag);
        void DeleteEmailTag(string mvTag, string trackingServer);
        string RestoreOldEmailTag(string subject, string oldMvTag, string newMvTag);
        bool CanExecuteGetSuggestedLocations(string trackingServerUrl);
    }
}
