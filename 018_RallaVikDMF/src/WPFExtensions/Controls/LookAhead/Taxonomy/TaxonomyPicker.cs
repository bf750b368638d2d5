using RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.Taxonomy
{
    /// <summary>
    /// A term picker over a TaxFieldViewModel (its DataContext): the look-ahead control of the people
    /// picker, which shows items by DisplayName as terms (FieldTaxonomyValue) have one too.
    /// </summary>
    public class TaxonomyPicker : PeoplePicker
    {
    }
}
