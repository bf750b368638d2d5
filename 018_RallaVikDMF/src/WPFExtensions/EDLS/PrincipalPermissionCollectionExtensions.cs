using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.WPFExtensions.EDLS
{
    /// <summary>
    /// What the permissions dialog reads off the set the EDLS service returns. The set holds only the principals and their
    /// levels, so the levels on offer are the levels seen on the item, and the user's rights are those of the levels the
    /// user holds there; levels are SharePoint role definitions, so the built-in ones are known by id.
    /// </summary>
    public static class PrincipalPermissionCollectionExtensions
    {
        const SPBasePermissions ReadRights = SPBasePermissions.ViewListItems | SPBasePermissions.OpenItems | SPBasePermissions.ViewVersions
            | SPBasePermissions.Open | SPBasePermissions.ViewPages | SPBasePermissions.ViewFormPages | SPBasePermissions.BrowseUserInfo
            | SPBasePermissions.UseClientIntegration | SPBasePermissions.UseRemoteAPIs | SPBasePermissions.CreateAlerts;

        const SPBasePermissions ContributeRights = ReadRights | SPBasePermissions.AddListItems | SPBasePermissions.EditListItems
            | SPBasePermissions.DeleteListItems | SPBasePermissions.DeleteVersions | SPBasePermissions.BrowseDirectories
            | SPBasePermissions.EditMyUserInfo | SPBasePermissions.ManagePersonalViews | SPBasePermissions.AddDelPrivateWebParts
            | SPBasePermissions.UpdatePersonalWebParts;

        const SPBasePermissions DesignRights = ContributeRights | SPBasePermissions.ManageLists | SPBasePermissions.ApproveItems
            | SPBasePermissions.CancelCheckout | SPBasePermissions.AddAndCustomizePages | SPBasePermissions.ApplyThemeAndBorder
            | SPBasePermissions.ApplyStyleSheets;

        /// <summary>The rights of SharePoint's built-in levels by role definition id; other levels count as none.</summary>
        static readonly Dictionary<int, SPBasePermissions> s_builtInRights = new Dictionary<int, SPBasePermissions>
        {
            { 1073741825, SPBasePermissions.ViewFormPages | SPBasePermissions.Open | SPBasePermissions.BrowseUserInfo }, // Limited Access
            { 1073741826, ReadRights }, // Read
            { 1073741924, ReadRights & ~SPBasePermissions.OpenItems }, // View Only
            { 1073741827, ContributeRights }, // Contribute
            { 1073741830, ContributeRights | SPBasePermissions.ManageLists }, // Edit
            { 1073741828, DesignRights }, // Design
            { 1073741829, SPBasePermissions.FullMask }, // Full Control
        };

        /// <summary>Every level held by a principal on the item, once each, in the order first seen.</summary>
        public static List<PermissionLevel> GetEffectivePermissionLevels(this PrincipalPermissionCollection permissions) =>
            (permissions?.Items ?? new PrincipalPermission[0]).SelectMany(p => p.Levels ?? new PermissionLevel[0])
                .Where(l => l != null).Distinct(new PermissionLevelComparer()).ToList();

        /// <summary>Whether the levels the user holds on the item grant all the given rights.</summary>
        public static bool DoesUserHavePermissions(this PrincipalPermissionCollection permissions, SPBasePermissions rights)
        {
            var user = FindCurrentUser(permissions);
            var held = (user?.Levels ?? new PermissionLevel[0])
                .Aggregate(SPBasePermissions.EmptyMask, (all, l) => all | (s_builtInRights.TryGetValue(l.Id, out var r) ? r : SPBasePermissions.EmptyMask));
            return (held & rights) == rights;
        }

        /// <summary>The user alone, holding every level on offer: the one principal of a private item.</summary>
        public static PrincipalPermission GetPrivatePermissions(this PrincipalPermissionCollection permissions)
        {
            var user = FindCurrentUser(permissions);
            var login = WindowsIdentity.GetCurrent().Name;
            return new PrincipalPermission
            {
                Id = user?.Id ?? -1,
                Name = user?.Name ?? login,
                LoginName = user?.LoginName ?? login,
                Type = PrincipalType.User,
                Levels = permissions.GetEffectivePermissionLevels().ToArray(),
            };
        }

        /// <summary>The level a new principal starts with: the one most principals on the item hold.</summary>
        public static IEnumerable<PermissionLevel> GetDefaultPermissionLevels(this PrincipalPermissionCollection permissions) =>
            (permissions?.Items ?? new PrincipalPermission[0]).SelectMany(p => p.Levels ?? new PermissionLevel[0])
                .Where(l => l != null).GroupBy(l => l.Id).OrderByDescending(g => g.Count()).Take(1).Select(g => g.First());

        /// <summary>The user's own entry: its login is the Windows login, bare or after a claims prefix ("i:0#.w|").</summary>
        static PrincipalPermission FindCurrentUser(PrincipalPermissionCollection permissions)
        {
            var login = WindowsIdentity.GetCurrent().Name;
            return (permissions?.Items ?? new PrincipalPermission[0]).FirstOrDefault(p => p.LoginName != null
                && (string.Equals(p.LoginName, login, StringComparison.OrdinalIgnoreCase)
                    || p.LoginName.EndsWith("|" + login, StringComparison.OrdinalIgnoreCase)));
        }
    }
}
