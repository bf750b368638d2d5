// Stand-in for Microsoft.Office.Core.COMAddIns (Office interop, not served here).
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Core
{
    public interface COMAddIns : IEnumerable
    {
    }

    /// <summary>In memory: the add-ins a stand-in application has loaded.</summary>
    public class COMAddInsClass : List<object>, COMAddIns
    {
    }
}
