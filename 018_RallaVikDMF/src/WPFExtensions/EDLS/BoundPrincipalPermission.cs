using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.WPFExtensions.EDLS
{
    /// <summary>
    /// A principal's permission as a grid row: Levels is the level names the level column edits, joined as that column joins them;
    /// GetLevels turns them back into levels seen on any principal.
    /// </summary>
    public class BoundPrincipalPermission
    {
        /// <summary>Every level seen on a principal so far, by name.</summary>
        private static readonly Dictionary<string, PermissionLevel> s_knownLevels = new Dictionary<string, PermissionLevel>();
        private readonly PrincipalPermission _permission;

        public BoundPrincipalPermission(PrincipalPermission permission)
        {
            _permission = permission;
            lock (s_knownLevels)
                foreach (var level in permission.Levels ?? new PermissionLevel[0])
                    s_knownLevels[level.Name] = level;
            Levels = string.Join(DataGridViewCheckBoxComboBoxColumn.Separator, (permission.Levels ?? new PermissionLevel[0]).Select(l => l.Name));
        }

        public int Id => _permission.Id;
        public string Name => _permission.Name;
        public string LoginName => _permission.LoginName;
        public string Levels { get; set; }

        public IEnumerable<PermissionLevel> GetLevels() =>
            (Levels ?? string.Empty).Split(new[] { DataGridViewCheckBoxComboBoxColumn.Separator.Trim() }, StringSplitOptions.RemoveEmptyEntries).Select(n => n.Trim())
                .Select(n => s_knownLevels.TryGetValue(n, out var level) ? level : null).Where(l => l != null);

        public static ExtendedBindingList<BoundPrincipalPermission> CreateBindingList(PrincipalPermissionCollection permissions) =>
            new ExtendedBindingList<BoundPrincipalPermission>((permissions?.Items ?? new PrincipalPermission[0]).Select(p => new BoundPrincipalPermission(p)).ToList());

        public static IEnumerable<PrincipalPermission> CreateList(IEnumerable<BoundPrincipalPermission> rows) =>
            rows.Select(r => new PrincipalPermission { Id = r.Id, Name = r.Name, LoginName = r.LoginName, Type = r._permission.Type, Levels = r.GetLevels().ToArray() });
    }

    /// <summary>Permission levels are the same level when their ids match.</summary>
    public class PermissionLevelComparer : IEqualityComparer<PermissionLevel>
    {
        public bool Equals(PermissionLevel x, PermissionLevel y) => x?.Id == y?.Id;

        public int GetHashCode(PermissionLevel level) => level?.Id ?? 0;
    }
}
