using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    /// <summary>
    /// Defines which type of outgoing rule currently is being configured.
    /// </summary>
    [Flags]
    [ComVisible(true)]
    [Guid("C2BEC841-2D4D-4579-B8A8-1C7F75FF677C")]
    public enum OutgoingRuleType
    {
        /// <summary>
        /// Address and Content are distinct bits, so a rule may be both; None (0) means neither.
        /// </summary>
        None = 0,
        Address = 1,
        Content = 2
    }
}
