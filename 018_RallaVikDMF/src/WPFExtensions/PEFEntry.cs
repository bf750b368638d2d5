/*
 * Mutable holder for one item's answer from the suggested-location XML: ProcessEmails fills it
 * from the Field nodes that share an EntryId and then copies its values onto the matching
 * IOutlookData. The string fields start as empty strings and SuggestedLocations as an empty
 * dictionary, so a freshly built entry reads as having no saved location and no suggestions.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.WPFExtensions
{
    public class PefEntry
    {
        private string entryId = string.Empty;
        private string tagId = string.Empty;
        private int tagIdIndex = 0;
        private bool existingTag = false;
        private string savedLocation = string.Empty;
        private string savedLibraryName = string.Empty;
        private string savedUrlDisplayName = string.Empty;
        private string savedWebAppUrl = string.Empty;
        private IDictionary<string, string> suggestedLocations;
        private bool showSuggestedLocations;

        public PefEntry()
        {
            suggestedLocations = new Dictionary<string, string>();
        }

        /// <summary>
        /// Empty for draft items, because ProcessEmails maps its "Draft" group key back to an empty
        /// string.
        /// </summary>
        public string EntryId
        {
            get { return entryId; }
            set { entryId = value; }
        }

        public string TagId
        {
            get { return tagId; }
            set { tagId = value; }
        }

        public int TagIdIndex
        {
            get { return tagIdIndex; }
            set { tagIdIndex = value; }
        }

        /// <summary>
        /// True when a Field node had ExistingTag="1"; such entries make ProcessEmails include the
        /// item in its returned list.
        /// </summary>
        public bool ExistingTag
        {
            get { return existingTag; }
            set { existingTag = value; }
        }

        public string SavedLocation
        {
            get { return savedLocation; }
            set { savedLocation = value; }
        }

        public string SavedLibraryName
        {
            get { return savedLibraryName; }
            set { savedLibraryName = value; }
        }

        public string SavedUrlDisplayName
        {
            get { return savedUrlDisplayName; }
            set { savedUrlDisplayName = value; }
        }

        public string SavedWebAppUrl
        {
            get { return savedWebAppUrl; }
            set { savedWebAppUrl = value; }
        }

        /// <summary>
        /// Keyed by ListFullUrl with the display name as the value, so adding the same URL twice
        /// throws. The setter can replace the dictionary, null included.
        /// </summary>
        public IDictionary<string, string> SuggestedLocations
        {
            get { return suggestedLocations; }
            set { suggestedLocations = value; }
        }

        public bool ShowSuggestedLocations
        {
            get { return showSuggestedLocations; }
            set { showSuggestedLocations = value; }
        }
    }
}
