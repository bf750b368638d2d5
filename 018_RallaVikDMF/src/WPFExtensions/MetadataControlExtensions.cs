using System;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Data;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The filtering of the custom field pack's lookups in MetadataControls.
    /// </summary>
    internal static class MetadataControlExtensions
    {
        /// <summary>
        /// The Boolean column of a lookup list that marks its items active.
        /// </summary>
        private const string ActiveFieldName = "Active";

        /// <summary>
        /// Filters the default view of the lookup's choices (the view the ComboBox or ListBox shows):
        /// only active items when the lookup list has an active field, and for a cascading lookup
        /// only items whose CascadeFilterField holds the parent's chosen id. The SelectedIds always
        /// stay. The caller refreshes the view.
        /// </summary>
        internal static void FilterLookupChoices(this Field field, LookupChoiceFilter filter)
        {
            bool activeOnly = field.Lookup.CustomFieldPack?.LookupListHasActiveField == true;
            CollectionViewSource.GetDefaultView(field.Lookup.Choices).Filter = item =>
            {
                if (!(item is Field.Choice choice))
                    return false;
                if (filter.SelectedIds.Contains(choice.Id))
                    return true;
                if (activeOnly && !IsTrue(GetValue(choice, ActiveFieldName)))
                    return false;
                // A lookup value reads "id;#text"; the id is compared.
                return filter.ParentId == null ||
                       GetValue(choice, filter.CascadeFilterField).Split(new[] { ";#" }, StringSplitOptions.None)[0] == filter.ParentId;
            };
        }

        private static string GetValue(Field.Choice choice, string internalName)
        {
            return internalName != null && choice.Values != null && choice.Values.TryGetValue(internalName, out var value) ? value ?? string.Empty : string.Empty;
        }

        private static bool IsTrue(string value)
        {
            return value == "1" || "TRUE".Equals(value, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Selects in a multiple-value lookup's list the choices its FieldValue holds that the
        /// filtered list still shows.
        /// </summary>
        internal static void ResynchList(this ListBox listBox)
        {
            if (!(listBox.DataContext is FieldValue fieldValue))
                return;
            listBox.SelectedItems.Clear();
            foreach (var choice in listBox.Items.OfType<Field.Choice>().Where(c => fieldValue.SelectedChoices.Contains(c)).ToList())
                listBox.SelectedItems.Add(choice);
        }
    }
}
