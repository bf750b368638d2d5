using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Implemented by an element used to generate a ProfileF1 Search Field Control.
    /// </summary>
    public interface ICustomSearchFieldElement
    {
        /// <summary>
        /// Supplies the context used when building the element's search field control.
        /// </summary>
        CustomSearchFieldElementContext FieldContext { get; }
    }

    /// <summary>
    /// Specifies the behavior and proprties of a ProfileF1 built-in Search Field Control.
    /// </summary>
    [ComVisible(false)]
    public interface ICustomSearchFieldFactory
    {
        /// <summary>
        /// Each returned item describes one search field type that the element provides.
        /// </summary>
        System.Collections.Generic.IEnumerable<CustomSearchField>
          GetFieldTypes();
    }
}
