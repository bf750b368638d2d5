/*
 * Pairs a list of file entries with a map from string to string.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.Interop.Types
{
    public interface IFileListItems
    {
        List<SpFileListItem> Items { get; }
        Dictionary<string, string> Properties { get; }
    }
}
