using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a set of file properties (RallaVik.SharePoint.Types.miveRenFileProperties).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpFileProperties))]
    public class miveRenFileProperties : ProxyObject, ImvSpFileProperties, IEnumerable<miveRenFileProperty>
    {
        public miveRenFileProperties() : base(new SharePoint.Types.miveRenFileProperties())
        { }

        internal SharePoint.Types.miveRenFileProperties Object => Unwrap<SharePoint.Types.miveRenFileProperties>();

        #region ImvSpFileProperties Members

        public void Add(miveRenFileProperty newProp) => Object.Add(newProp.Object);
        public int Count => Object.Count;
        public void Remove(miveRenFileProperty newProp) => Object.Remove(newProp.Object);
        public miveRenFileProperty this[int index] => WrapObject<miveRenFileProperty>(Object[index]);

        public IEnumerator<miveRenFileProperty> GetEnumerator()
        {
            foreach (SharePoint.Types.miveRenFileProperty property in Object)
                yield return WrapObject<miveRenFileProperty>(property);
        }

        IEnumerator ImvSpFileProperties.GetEnumerator() => GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        #endregion
    }
}
