/*
 * Picks the editor template for each Field from its Type string and looks the template up as a
 * resource from the container element. Single and multi user fields share one template, and so do
 * single and multi taxonomy fields.
 */
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.PushFavorites.Management.Model;

namespace RallaVik.DMF.PushFavorites.Management
{
    public class ItemPropertiesDataTemplateSelector : DataTemplateSelector
    {
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // The cast assumes every item is a Field. FindResource searches upward from the
            // container, so the named templates must be defined there or in an ancestor.
            var field = (Field)item;
            var element = container as FrameworkElement;

            switch (field.Type)
            {
                case "Text": return element.FindResource("FieldTextTemplate") as DataTemplate;
                case "Note": return element.FindResource("FieldNoteTemplate") as DataTemplate;
                case "Choice": return element.FindResource("FieldChoiceTemplate") as DataTemplate;
                case "Boolean": return element.FindResource("FieldBooleanTemplate") as DataTemplate;
                case "URL": return element.FindResource("FieldURLTemplate") as DataTemplate;
                case "User":
                case "UserMulti": return element.FindResource("FieldUserTemplate") as DataTemplate;
                case "TaxonomyFieldType":
                case "TaxonomyFieldTypeMulti": return element.FindResource("FieldTaxonomyTemplate") as DataTemplate;
            }

            // Any unlisted type gets an empty template, so such a field shows no editor.
            return new DataTemplate();
        }
    }
}
