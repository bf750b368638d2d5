using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a SharePoint field (RallaVik.SharePoint.Types.Field).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IField))]
    public class Field : ProxyObject, IField
    {
        public Field() : base(new SharePoint.Types.Field())
        { }

        internal SharePoint.Types.Field Object => Unwrap<SharePoint.Types.Field>();

        #region IField Members

        public string BaseType => Object.BaseType;
        public string DefaultValue
        {
            get => Object.DefaultValue;
            set => Object.DefaultValue = value;
        }
        public string Description => Object.Description;
        public string DisplayName => Object.DisplayName;
        public bool EnforceUniqueValues => Object.EnforceUniqueValues;
        public string GetCustomProperty(string propertyName) => Object.GetProperty(propertyName);
        public bool Hidden => Object.Hidden;
        public Guid Id => Object.Id;
        public string InternalName => Object.InternalName;
        public bool ReadOnly => Object.ReadOnly;
        public void Reinitialize(string baseType) => Object.BaseType = baseType;
        public bool Required => Object.Required;
        public string this[string propertyName] => Object.GetProperty(propertyName);
        public string Type => Object.Type;
        public bool IsShared => Object.IsShared;

        #endregion
    }
}
