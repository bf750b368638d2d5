// Stand-in for Microsoft.Office.Interop.Excel.AddIns (Excel interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.Excel
{
    public interface AddIns : IEnumerable
    {
    }
}
