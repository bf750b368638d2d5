using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// COM-facing wrapper over a file's version history (RallaVik.SharePoint.Types.miveRenFileVersions).
    /// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(ImvSpFileVersions))]
    public class miveRenFileVersions : ProxyObject, ImvSpFileVersions, IEnumerable<miveRenFileVersion>
    {
        public miveRenFileVersions() : base(null)
        { }

        internal SharePoint.Types.miveRenFileVersions Object => Unwrap<SharePoint.Types.miveRenFileVersions>();

        #region ImvSpFileVersions Members

        public int Count => Object.Count;
        public miveRenFileVersion LatestVersion => WrapObject<miveRenFileVersion>(Object.LatestVersion);
#pragma warning disable 618 // the list id and versioning flag are only known for servers that report them
        public Guid ListID => Object.listID;
        public bool VersioningEnabled => Object.versioningEnabled;
#pragma warning restore 618
        public miveRenFileVersion this[string versionNumber] => WrapObject<miveRenFileVersion>(Object[versionNumber]);

        public IEnumerator<miveRenFileVersion> GetEnumerator()
        {
            foreach (SharePoint.Types.miveRenFileVersion version in Object)
                yield return WrapObject<miveRenFileVersion>(version);
        }

        IEnumerator ImvSpFileVersions.GetEnumerator() => GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        #endregion
    }
}
