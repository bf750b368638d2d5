/*
 * Bit flags for an item's compliance tag policy; the values combine with the | operator.
 */
using System;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    // https://msdn.microsoft.com/en-us/library/microsoft.sharepoint.client.compliancetagpolicies.getcomplianceflags.aspx
    [Flags]
    public enum ComplianceFlags
    {
        TagPolicyNone = 0,
        TagPolicyHold = 1 << 0,
        TagPolicyExplicit = 1 << 1,
        TagPolicyRecord = 1 << 2,
        TagPolicyReviewing = 1 << 3,
        TagPolicyReviewed = 1 << 4,
        /// <summary>
        /// Bits 5 and 7 are unused, so the shifts jump from 4 to 6 and from 6 to 8; for example,
        /// Hold|Record is 5.
        /// </summary>
        TagPolicyInheritFromFolder = 1 << 6,
        TagPolicyRecordUnlocked = 1 << 8,
    }
}
