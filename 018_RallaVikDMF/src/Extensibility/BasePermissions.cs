/*
 * Permission bits as a 64-bit flag enum. Each named permission owns one bit, and a set of
 * permissions is formed by OR-ing members: AddListItems | EditListItems = 2 | 4 = 6. Command
 * interfaces expose such a set as RequiredPermissions, and tree items report theirs as
 * EffectiveBasePermissions.
 */
using System;
using System.Runtime.InteropServices;
#pragma warning disable 1591

namespace RallaVik.DMF.Extensibility
{

    /// <summary>
    /// Basic permission flags which can be provided to a prefilter for a command.
    /// </summary>
    [Flags]
    [ComVisible(true)]
    [Guid("1A802A6D-3F1F-47D8-BB68-0C5D011D9C69")]
    public enum BasePermissions : ulong
    {
        // ReSharper disable UnusedMember.Global
        // ReSharper disable InconsistentNaming
        AddAndCustomizePages = 1UL << 18,
        /// <summary>
        /// Members are sorted by name, not by bit, so check every shift before adding one. Bits 10,
        /// 14, 15, 32 to 35 and 41 to 61 carry no name.
        /// </summary>
        AddDelPrivateWebParts = 1UL << 28,
        AddListItems = 1UL << 1,
        AnonymousSearchAccessList = 1UL << 13,
        AnonymousSearchAccessWebLists = 1UL << 31,
        ApplyStyleSheets = 1UL << 20,
        ApplyThemeAndBorder = 1UL << 19,
        ApproveItems = 1UL << 4,
        BrowseDirectories = 1UL << 26,
        BrowseUserInfo = 1UL << 27,
        CancelCheckout = 1UL << 8,
        CreateAlerts = 1UL << 39,
        CreateGroups = 1UL << 24,
        CreateSSCSite = 1UL << 22,
        DeleteListItems = 1UL << 3,
        DeleteVersions = 1UL << 7,
        EditListItems = 1UL << 2,
        EditMyUserInfo = 1UL << 40,
        /// <summary>
        /// Zero, so Enum.HasFlag returns true for it on any value.
        /// </summary>
        EmptyMask = 0UL,
        EnumeratePermissions = 1UL << 62,
        /// <summary>
        /// UInt64.MaxValue &gt;&gt; 1 is 0x7FFFFFFFFFFFFFFF, which sets bits 0 to 62. It covers
        /// every named bit and the unnamed ones, and leaves only bit 63 clear.
        /// </summary>
        FullMask = UInt64.MaxValue >> 1,
        ManageAlerts = 1UL << 38,
        ManageLists = 1UL << 11,
        ManagePermissions = 1UL << 25,
        ManagePersonalViews = 1UL << 9,
        ManageSubwebs = 1UL << 23,
        ManageWeb = 1UL << 30,
        Open = 1UL << 16,
        OpenItems = 1UL << 5,
        UpdatePersonalWebParts = 1UL << 29,
        UseClientIntegration = 1UL << 36,
        UseRemoteAPIs = 1UL << 37,
        ViewFormPages = 1UL << 12,
        ViewListItems = 1UL << 0,
        ViewPages = 1UL << 17,
        ViewUsageData = 1UL << 21,
        ViewVersions = 1UL << 6,
        // ReSharper restore UnusedMember.Global
        // ReSharper restore InconsistentNaming
    }
}
