// Stand-in for Microsoft.SharePoint.Client.BasePermissions (SharePoint CSOM, not served here).
using System.Collections.Generic;

namespace Microsoft.SharePoint.Client
{
    public class BasePermissions
    {
        private readonly HashSet<PermissionKind> _kinds = new HashSet<PermissionKind>();

        public static BasePermissions Full()
        {
            BasePermissions permissions = new BasePermissions();
            permissions.Set(PermissionKind.FullMask);
            return permissions;
        }

        public void Set(PermissionKind perm) => _kinds.Add(perm);

        public void Clear(PermissionKind perm) => _kinds.Remove(perm);

        public void ClearAll() => _kinds.Clear();

        internal bool HasAll(BasePermissions mask) => System.Linq.Enumerable.All(mask._kinds, Has);

        public bool Has(PermissionKind perm) => perm == PermissionKind.EmptyMask || _kinds.Contains(PermissionKind.FullMask) || _kinds.Contains(perm);
    }
}
