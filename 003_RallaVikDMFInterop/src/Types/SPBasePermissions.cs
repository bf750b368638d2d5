/*
 * Access rights as a 64-bit flags mask with one bit per right, combined and tested with bitwise
 * operators.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    [Flags]
    public enum SPBasePermissions : ulong
    {
        AddAndCustomizePages = 0x40000,
        AddDelPrivateWebParts = 0x10000000,
        AddListItems = 0x2,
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
        DeleteListItems = 0x8,
        DeleteVersions = 0x80,
        EditListItems = 0x4,
        EditMyUserInfo = 0x10000000000,
        /// <summary>
        /// EmptyMask is 0 and grants nothing. HasFlag(EmptyMask) is true for every value, so test
        /// for it with equality.
        /// </summary>
        EmptyMask = 0x0,
        EnumeratePermissions = 0x4000000000000000,
        /// <summary>
        /// FullMask sets bits 0 to 62 and leaves bit 63 clear. For example, ViewListItems |
        /// AddListItems | EditListItems is 0x7, and 0x7 &amp; DeleteListItems is 0, so that mask
        /// cannot delete.
        /// </summary>
        FullMask = 0x7fffffffffffffff,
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
        ViewListItems = 0x1,
        ViewPages = 0x20000,
        ViewUsageData = 0x200000,
        ViewVersions = 0x40
    }
}
