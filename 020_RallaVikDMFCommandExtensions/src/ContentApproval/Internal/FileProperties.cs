/*
 * Fetches in one server round trip the values that decide which approval actions fit a single
 * file. These are its minor version number, the list's minor-versioning and moderation settings,
 * and the item's effective permissions, checkout type and moderation status. The constructor only
 * stores the two URLs. LoadProperties must run before the getters mean anything; until then every
 * flag and number holds its default. The getters derive their answers from these stored values
 * without further server calls.
 */
using Microsoft.SharePoint.Client;
using System;
using System.Linq.Expressions;

using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.Internal
{
    internal class FileProperties
    {
        /// <summary>
        /// Set only by LoadProperties from the item's effective permissions. The permission getters
        /// depend on that load having succeeded.
        /// </summary>
        BasePermissions _basePermission;
        int _minorVersion;
        readonly string _webUrl;
        readonly string _serverRelativeFileUrl;
        int _moderationStatus;

        public bool IsFileCheckedOut
        {
            get;
            private set;
        }

        public bool IsContentApprovalEnabled
        {
            get;
            private set;
        }

        public bool IsMinorVersionEnabled
        {
            get;
            private set;
        }

        public bool HasApprovePermissions
        {
            get
            {
                return _basePermission.Has(PermissionKind.ApproveItems);
            }
        }

        public bool HasContributePermissions
        {
            get
            {
                return _basePermission.Has(PermissionKind.AddListItems) ||
                    _basePermission.Has(PermissionKind.EditListItems);
            }

        }
        public bool HasApproveOrContributePermissions
        {
            get
            {
                return HasApprovePermissions || HasContributePermissions;
            }
        }

        public bool IsMajorVersionEnabled
        {
            get
            {
                return !IsMinorVersionEnabled;
            }
        }


        /// <summary>
        /// Any nonzero minor number counts as minor. Version 2.3 has MinorVersion 3 and is minor,
        /// while 3.0 has 0 and is major.
        /// </summary>
        public bool IsMinorVersion
        {
            get
            {
                return _minorVersion > 0;
            }
        }

        public bool IsMajorVersion
        {
            get
            {
                return _minorVersion == 0;
            }
        }

        public bool IsDraftOrRejected
        {
            get
            {
                return _moderationStatus == Convert.ToInt32(ModerationStatus.Draft) ||
                    _moderationStatus == Convert.ToInt32(ModerationStatus.Rejected);
            }
        }

        public bool IsApproved
        {
            get
            {
                return _moderationStatus == Convert.ToInt32(ModerationStatus.Approved);
            }
        }

        public bool IsPending
        {
            get
            {
                return _moderationStatus == Convert.ToInt32(ModerationStatus.Pending);
            }
        }

        public FileProperties(
            string webUrl,
            string serverRelativeFileUrl)
        {
            _webUrl = webUrl;
            _serverRelativeFileUrl = serverRelativeFileUrl;
        }

        public void LoadProperties()
        {
            try
            {
                // RunSync blocks this thread until the authenticated context is ready. The using
                // block disposes that context even when the query throws.
                using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(_webUrl)))
                {
                    var file =
                      DMFUrlUtility.SupportsSpecialCharactersInPath(_webUrl)
                      ? context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(_serverRelativeFileUrl))
                      : context.Web.GetFileByServerRelativeUrl(_serverRelativeFileUrl);
                    var listItem = file.ListItemAllFields;
                    var list = listItem.ParentList;

                    context.Load(file, x => x.ServerRelativeUrl, x => x.MajorVersion, x => x.MinorVersion);
                    context.Load(listItem, x => x.Id, x => x.EffectiveBasePermissions, x => x.File.CheckOutType, x => x["_ModerationStatus"]);
                    context.Load(list, x => x.Id, x => x.Title, x => x.EnableVersioning, x => x.EnableMinorVersions, x => x.ForceCheckout, x => x.EnableModeration);
                    // Until this executes, the Load calls only queue the requested properties.
                    // Reading them earlier would throw, so every assignment below must come after
                    // it.
                    context.ExecuteQuery();

                    IsMinorVersionEnabled = list.EnableMinorVersions;
                    _basePermission = listItem.EffectiveBasePermissions;
                    _minorVersion = file.MinorVersion;
                    // Convert.ToInt32 turns a null field value into 0 rather than throwing.
                    _moderationStatus = Convert.ToInt32(listItem["_ModerationStatus"]);
                    IsFileCheckedOut = listItem.File.CheckOutType != CheckOutType.None;
                    IsContentApprovalEnabled = list.EnableModeration;
                }
            }
            catch (Exception ex)
            {
                // When authentication or the query fails, the error is logged and not rethrown. On
                // a first load the fields then keep their defaults, which callers cannot tell from
                // real values.
                Logging.LogError(string.Format("Failed to load properties for file '{0}' and web url '{1}': {2}",
                                _serverRelativeFileUrl, _webUrl, ex));
            }
        }
    }
}
