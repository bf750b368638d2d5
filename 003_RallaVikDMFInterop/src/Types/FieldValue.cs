using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a field's value (RallaVik.SharePoint.Types.FieldValue).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IFieldValue))]
    public class FieldValue : ProxyObject, IFieldValue
    {
        public FieldValue() : base(null)
        { }

        internal SharePoint.Types.FieldValue Object => Unwrap<SharePoint.Types.FieldValue>();

        #region IFieldValue Members

        public Field Field => WrapObject<Field>(Object.Field);
        public string DisplayValue => Object.DisplayValue;
        public FieldChoiceValue Choice => WrapObject<FieldChoiceValue>(Object.Choice);
        public IEnumerable<FieldChoiceValue> SelectedChoices =>
            Object.SelectedChoices.Select(x => WrapObject<FieldChoiceValue>(x)).ToList().AsReadOnly();

        #endregion
    }
}
