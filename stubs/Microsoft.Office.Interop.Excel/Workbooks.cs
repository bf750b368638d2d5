// Stand-in for Microsoft.Office.Interop.Excel.Workbooks (Excel interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.Excel
{
    public interface Workbooks : IEnumerable
    {
        Workbook this[object Index] { get; }
        int Count { get; }
        Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null,
            object Password = null, object WriteResPassword = null, object IgnoreReadOnlyRecommended = null,
            object Origin = null, object Delimiter = null, object Editable = null, object Notify = null,
            object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null);
        Workbook Add(object Template = null);
        bool CanCheckOut(string Filename);
        void CheckOut(string Filename);
    }
}
