using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a choice of a field value (an Extensibility IFieldChoiceValue: a field choice or a term).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IFieldChoiceValue))]
    public class FieldChoiceValue : ProxyObject, IFieldChoiceValue
    {
        public FieldChoiceValue() : base(null)
        { }

        internal Extensibility.Profiling.IFieldChoiceValue Object => Unwrap<Extensibility.Profiling.IFieldChoiceValue>();

        #region IFieldChoiceValue Members

        public string Id => Object.Id;
        public string Value => Object.DisplayName;

        #endregion
    }
}
