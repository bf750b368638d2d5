using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    [Flags]
    [ComVisible(true)]
    [Guid("1238D2CF-46A1-4E3E-849E-155ABCECA0C4")]
    public enum RuleScope
    {
        None = 0,
        Incoming = 1,
        Outgoing = 2,
        Both = 3
    }
}
