/*
 * Bit flags for creating or editing folders and document sets; each value is a distinct bit, so
 * modes can be combined.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace RallaVik.DMF.Interop.Types
{
    [Flags]
    [SuppressMessage("Microsoft.Naming", "CA1714:FlagsEnumsShouldHavePluralNames")]
    public enum FolderViewMode
    {
        NewFolder = 0x01,
        NewDocumentSet = 0x02,
        EditFolder = 0x04,
        EditDocumentSet = 0x08
    }
}
