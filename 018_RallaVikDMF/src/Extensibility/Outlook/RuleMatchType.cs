using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    /// <summary>
    ///  Supports or dictates match requirements for user selected experessions.
    /// </summary>
    [Flags]
    [ComVisible(true)]
    [Guid("C26D3622-4D1D-48E0-96CC-1A562151293B")]
    public enum RuleMatchType
    {
        /// <summary>
        /// The values count up from zero rather than being bit flags, so Regex (3) equals Any |
        /// None; compare with equality, not HasFlag.
        /// </summary>
        All = 0,
        Any = 1,
        None = 2,
        Regex = 3
    }
}
