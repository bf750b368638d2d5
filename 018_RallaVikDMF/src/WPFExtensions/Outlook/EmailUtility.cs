using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using Aspose.Email.Mapi;
using DMFUtilities;
using RallaVik.DMF.Extensibility.Email;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Outlook
{
    /// <summary>
    /// E-mail helpers of the Outlook add-in: the file types an e-mail is saved as, saving an Outlook item to a file,
    /// looking items up by entry ID, and whether an item is a stub (an archive's placeholder) by the plug-ins'
    /// IStubDefinition exports.
    /// </summary>
    public sealed class EmailUtility
    {
        private const int OlMSGUnicode = 9;
        private static readonly Lazy<EmailUtility> s_current = new Lazy<EmailUtility>(() =>
        {
            var utility = new EmailUtility();
            ExtensibilityUtility.SatisfyImportsOnce(utility);
            return utility;
        });

        public static EmailUtility Current => s_current.Value;

        [ImportMany(AllowRecomposition = true)]
        private IEnumerable<Lazy<IStubDefinition, IDictionary<string, object>>> StubDefinitions { get; set; }

        /// <summary>The file types (with the dot) an e-mail can be saved as.</summary>
        public static List<string> GetEmailFileTypes() => new List<string> { ".msg", ".eml" };

        /// <summary>Saves the item as an Outlook message (Unicode) at the path and returns the path it was saved to.</summary>
        public static string OutlookItemSaveAs(object outlookItem, string path)
        {
            ((dynamic)outlookItem).SaveAs(path, OlMSGUnicode);
            return path;
        }

        /// <summary>The items of a store by entry ID; an ID that no longer finds its item is left out.</summary>
        public static IDictionary<string, object> GetOutlookItems(object outlookApplication, string storeId, List<string> entryIds)
        {
            dynamic mapi = ((dynamic)outlookApplication).GetNamespace("MAPI");
            var items = new Dictionary<string, object>();
            foreach (var entryId in entryIds.Distinct())
            {
                try
                {
                    items[entryId] = mapi.GetItemFromID(entryId, storeId);
                }
                catch (Exception ex)
                {
                    Trace.WriteWarning($"Outlook item {entryId} not found: {ex.Message}");
                }
            }
            return items;
        }

        /// <summary>Whether a stub definition of a plug-in recognises the item (the saved message is not needed for that).</summary>
        public bool IsStub(object outlookItem, MapiMessage message) =>
            ExtensibilityUtility.GetSupportedImports(StubDefinitions ?? Enumerable.Empty<Lazy<IStubDefinition, IDictionary<string, object>>>())
                .Any(definition => definition.IsStub(outlookItem));
    }
}
