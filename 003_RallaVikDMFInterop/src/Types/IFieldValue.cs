/*
 * Read-only view of a field's value: the field, its display text, a single choice and all selected
 * choices.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.Interop.Types
{
    public interface IFieldValue
    {
        Field Field { get; }
        string DisplayValue { get; }
        FieldChoiceValue Choice { get; }
        IEnumerable<FieldChoiceValue> SelectedChoices { get; }
    }
}
