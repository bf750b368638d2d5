/*
 * Holds flag and plain enumerations for tree item kinds, insert positions, tree display modes and
 * SharePoint-style base permission bits. Values of the Flags enums combine with bitwise OR, so
 * callers test membership with HasFlag or a mask rather than with equality.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	[Guid("A306015E-1768-44FA-8042-E38DE57AD08D")]
	[Flags]
	public enum TreeItemTypes
	{
		None = 0,
		WebApplication = 1,
		SiteCollection = 2,
		Site = 4,
		Library = 8,
		Folder = 16,
		DocumentSet = 32,
		MetadataNavigationFolderGroup = 64,
		MetadataNavigationTaxonomyTerm = 128,
		MetadataNavigationTaxonomyTermSet = 256,
		MetadataNavigationContentType = 512,
		MetadataNavigationContentTypeGroup = 1024,
		MetadataNavigationChoice = 2048,
		MetadataNavigationChoiceGroup = 4096,
		Servers = 8192,
		HubSite = 16384,
		/// <summary>
		/// 32767 is the sum of every kind above (1 through 16384), that is 2^15 - 1, so it covers
		/// any combination of them.
		/// </summary>
		All = 32767
	}

	[Guid("4CDA59D7-684F-40D7-B873-13BF0D917CC6")]
	public enum InsertPosition
	{
		Before,
		After
	}

	[Guid("FBB158CE-B016-4927-A6AF-CB97C4591419")]
	[Flags]
	public enum TreeModes
	{
		SharePoint = 1,
		Favourites = 2,
		AddFavourite = 4,
		Recents = 8,
		Search = 16,
		/// <summary>
		/// All is built from the members, so a new mode is included only if it is added here too;
		/// its value is 31.
		/// </summary>
		All = SharePoint | Favourites | AddFavourite | Recents | Search
	}

	[Guid("1A802A6D-3F1F-47D8-BB68-0C5D011D9C69")]
	[Flags]
	public enum BasePermissions : ulong
	{
		/// <summary>
		/// The enum is backed by ulong because the bits reach past 32 bits, up to
		/// 0x4000000000000000.
		/// </summary>
		ViewListItems = 0x1,
		AddListItems = 0x2UL,
		EditListItems = 0x4UL,
		DeleteListItems = 0x8UL,
		ApproveItems = 0x10UL,
		OpenItems = 0x20UL,
		ViewVersions = 0x40UL,
		DeleteVersions = 0x80UL,
		CancelCheckout = 0x100UL,
		ManagePersonalViews = 0x200UL,
		ManageLists = 0x800UL,
		ViewFormPages = 0x1000UL,
		AnonymousSearchAccessList = 0x2000UL,
		Open = 0x10000UL,
		ViewPages = 0x20000UL,
		AddAndCustomizePages = 0x40000UL,
		ApplyThemeAndBorder = 0x80000UL,
		ApplyStyleSheets = 0x100000UL,
		ViewUsageData = 0x200000UL,
		CreateSSCSite = 0x400000UL,
		ManageSubwebs = 0x800000UL,
		CreateGroups = 0x1000000UL,
		ManagePermissions = 0x2000000UL,
		BrowseDirectories = 0x4000000UL,
		BrowseUserInfo = 0x8000000UL,
		AddDelPrivateWebParts = 0x10000000UL,
		UpdatePersonalWebParts = 0x20000000UL,
		ManageWeb = 0x40000000UL,
		AnonymousSearchAccessWebLists = 0x80000000UL,
		UseClientIntegration = 0x1000000000UL,
		UseRemoteAPIs = 0x2000000000UL,
		ManageAlerts = 0x4000000000UL,
		CreateAlerts = 0x8000000000UL,
		EditMyUserInfo = 0x10000000000UL,
		EnumeratePermissions = 0x4000000000000000UL,
		/// <summary>
		/// FullMask sets every bit except the highest, so it includes every named permission.
		/// </summary>
		FullMask = 0x7FFFFFFFFFFFFFFFUL,
		EmptyMask = 0x0
	}
}
