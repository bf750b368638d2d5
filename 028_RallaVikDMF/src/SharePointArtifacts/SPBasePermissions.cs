/*
 * Defines permission bits as a 64-bit flag set, so one value can hold any combination and a single
 * right is tested by masking, e.g. (p & EditListItems) != 0, with ViewListItems | AddListItems
 * giving 3.
 */
#pragma warning disable CA2326
#pragma warning disable CA2327
#pragma warning disable CA2328

using System;

namespace RallaVik.DMF.SharePointArtifacts
{
    /// <summary>
    /// The UInt64 base holds bits above 32, such as CreateAlerts at 0x8000000000 and
    /// EnumeratePermissions at bit 62.
    /// </summary>
    [Flags]
    public enum SPBasePermissions : UInt64
    {
        AddAndCustomizePages = 0x40000,
        AddDelPrivateWebParts = 0x10000000,
        AddListItems = 2,
        AnonymousSearchAccessList = 0x2000,
        AnonymousSearchAccessWebLists = 0x80000000,
        ApplyStyleSheets = 0x100000,
        ApplyThemeAndBorder = 0x80000,
        ApproveItems = 0x10,
        BrowseDirectories = 0x4000000,
        BrowseUserInfo = 0x8000000,
        CancelCheckout = 0x100,
        CreateAlerts = 0x8000000000,
        CreateGroups = 0x1000000,
        CreateSSCSite = 0x400000,
        DeleteListItems = 8,
        DeleteVersions = 0x80,
        EditListItems = 4,
        EditMyUserInfo = 0x10000000000,
        /// <summary>
        /// EmptyMask and None are both 0, so they are equal and a zero value has two names.
        /// </summary>
        EmptyMask = 0,
        None = 0,
        EnumeratePermissions = 0x4000000000000000,
        /// <summary>
        /// FullControl equals FullMask with bit 48 (0x0001000000000000) cleared, so FullControl |
        /// 0x0001000000000000 == FullMask.
        /// </summary>
        FullControl = 0x7FFEFFFFFFFFFFFF,
        FullMask = 0x7FFFFFFFFFFFFFFF,
        ManageAlerts = 0x4000000000,
        ManageLists = 0x800,
        ManagePermissions = 0x2000000,
        ManagePersonalViews = 0x200,
        ManageSubwebs = 0x800000,
        ManageWeb = 0x40000000,
        Open = 0x10000,
        OpenItems = 0x20,
        UpdatePersonalWebParts = 0x20000000,
        UseClientIntegration = 0x1000000000,
        UseRemoteAPIs = 0x2000000000,
        ViewFormPages = 0x1000,
        ViewListItems = 1,
        ViewPages = 0x20000,
        ViewUsageData = 0x200000,
        ViewVersions = 0x40,
    }
}
