/*
 * Translates permissions between SharePoint client permission sets, the program's own
 * SPBasePermissions flags and local file access rights. SPBaseToFileAccess answers whether one
 * SPBasePermissions value is granted on a file, using the access checks that UserFileAccessRights
 * reports for the file's full path. ConvertBasePermissions builds a combined SPBasePermissions
 * value from a client BasePermissions object by testing twelve permission kinds. The two methods
 * share no state and can be called in any order.
 */
using DMFUtilities;
using RallaVik.DMF.SharePointArtifacts;
using Microsoft.SharePoint.Client;
using System.IO;
using System.Security.AccessControl;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    public class ConvertPermissions
    {
        /// <summary>
        /// Returns true only when the file grants the access mapped to the given permission; any
        /// value without a mapping yields false.
        /// </summary>
        public static bool SPBaseToFileAccess(FileInfo file,
                                             RallaVik.DMF.SharePointArtifacts.SPBasePermissions permissions)
        {
            UserFileAccessRights userFileAccessRights = new UserFileAccessRights(file.FullName);
            // The switch compares the whole value, so a combined value such as ViewListItems |
            // EditListItems matches no case and returns false, even if each flag alone would pass.
            switch (permissions)
            {
                case RallaVik.DMF.SharePointArtifacts.SPBasePermissions.FullMask:
                    return userFileAccessRights.canFullControl();

                case RallaVik.DMF.SharePointArtifacts.SPBasePermissions.ViewListItems:
                    return userFileAccessRights.canRead();

                case RallaVik.DMF.SharePointArtifacts.SPBasePermissions.EditListItems:
                    return userFileAccessRights.canWriteData();

                case RallaVik.DMF.SharePointArtifacts.SPBasePermissions.DeleteListItems:
                    return userFileAccessRights.canDelete();

                // OpenItems and Open both map to the same read-data check.
                case RallaVik.DMF.SharePointArtifacts.SPBasePermissions.OpenItems:
                    return userFileAccessRights.canReadData();

                case RallaVik.DMF.SharePointArtifacts.SPBasePermissions.Open:
                    return userFileAccessRights.canReadData();
            }
            // Reached for None, FullMask's siblings without a case, and every combined value.
            return false;
        }

        public static RallaVik.DMF.SharePointArtifacts.SPBasePermissions
           ConvertBasePermissions(Microsoft.SharePoint.Client.BasePermissions itempermissions)
        {
            try
            {
                // A null permission set means no permissions rather than an error.
                if (itempermissions == null)
                    return RallaVik.DMF.SharePointArtifacts.SPBasePermissions.None;
                // Flags are OR-ed in one by one: an item holding Open and ViewListItems ends as
                // Open | ViewListItems, and permission kinds not tested below are dropped.
                RallaVik.DMF.SharePointArtifacts.SPBasePermissions permissions =
                                 RallaVik.DMF.SharePointArtifacts.SPBasePermissions.None;
                if (itempermissions.Has(PermissionKind.AddListItems))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.AddListItems;

                if (itempermissions.Has(PermissionKind.ApproveItems))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.ApproveItems;

                if (itempermissions.Has(PermissionKind.DeleteListItems))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.DeleteListItems;

                if (itempermissions.Has(PermissionKind.EditListItems))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.EditListItems;

                if (itempermissions.Has(PermissionKind.EnumeratePermissions))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.EnumeratePermissions;

                if (itempermissions.Has(PermissionKind.ManageLists))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.ManageLists;

                if (itempermissions.Has(PermissionKind.ManagePermissions))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.ManagePermissions;

                if (itempermissions.Has(PermissionKind.Open))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.Open;

                if (itempermissions.Has(PermissionKind.OpenItems))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.OpenItems;

                if (itempermissions.Has(PermissionKind.ViewListItems))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.ViewListItems;

                if (itempermissions.Has(PermissionKind.ViewVersions))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.ViewVersions;

                if (itempermissions.Has(PermissionKind.DeleteVersions))
                    permissions |= RallaVik.DMF.SharePointArtifacts.SPBasePermissions.DeleteVersions;

                return permissions;
            }
            catch (System.Exception Ex)
            {
                // Any failure while testing the kinds is logged and reported as None, so callers
                // cannot tell a failed conversion from an item with no permissions.
                Trace.WriteError("ConvertSPBasePermissions -> Unable to convert permissions - " + Ex.ToString());
                return RallaVik.DMF.SharePointArtifacts.SPBasePermissions.None;
            }
        }
    }
}
