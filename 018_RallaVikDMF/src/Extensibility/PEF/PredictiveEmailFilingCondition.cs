using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PEF
{
    /// <summary>
    /// Values follow declaration order, so reordering members changes what stored conditions mean.
    /// </summary>
    [Guid("D09D9770-CCCF-40A2-9671-86BA1B826022")]
    [ComVisible(true)]
    [Flags]
    public enum PredictiveEmailFilingCondition
    {
        To,
        From,
        ConversationId,
        /// <summary>Sender and recipients' display names (PEF filing by rules, 016).</summary>
        DisplayNames,
        /// <summary>Not a field of its own; skipped when the fields are tried in turn.</summary>
        Other
    }
}
