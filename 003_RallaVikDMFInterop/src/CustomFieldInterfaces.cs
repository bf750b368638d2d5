using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Interface used to implement and retrieve Element-specific Field Context Information.
    /// The element is instantiated within ProfileF1 and the method invoked to retrieve the context information.
    /// </summary>
    public interface ICustomFieldElement
    {
        /// <summary>
        /// Read after the element has been instantiated, so it must be valid without any other
        /// setup.
        /// </summary>
        CustomFieldElementContext FieldContext { get; }        
    }

    /// <summary>
    /// Interface that will instantiate a Custom Field Control for binding with a ProfileF1 Extensibility Element.  
    /// </summary>
    [ComVisible(false)]
    public interface ICustomFieldFactory
    {
        /// <summary>
        /// Each returned CustomField is one field type the element can create a control for.
        /// </summary>
        IEnumerable<CustomField> GetFieldTypes();
    }
        
}
