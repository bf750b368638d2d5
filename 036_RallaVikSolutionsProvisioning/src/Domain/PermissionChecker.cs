/*
 * Answers whether tree-view commands may run for the selected SharePoint item by checking the
 * current user's effective permissions, tenant access or a per-user registry option. Each check
 * builds a string key and hands a factory to a Cache, so the remote check only happens when that
 * cache calls the factory. CanProvisionExecute also stores the logged-on user in
 * BusinessProcessor.LoginName, and the other keys include that name, so calling it first keeps
 * their answers per user. All checks share one CsomHelper created in the static constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.Shared;

namespace RallaVik.Solutions.Provisioning.Domain
{
    internal static partial class PermissionChecker
    {
        /// <summary>
        /// Shared cache used only by CanAddWebApplicationExecute and CanExecute; the other checks
        /// use the cache passed in by the caller.
        /// </summary>
        private static readonly Internal.Cache _cache;
        internal static bool CanProvisionExecute(IDMFTreeView treeView, List<IExternalTreeCommandDefinition> children, Internal.Cache cache)
        {
            var webApplicationUrl = treeView.SelectedItem.WebAppUrl;

            // The key holds the web application URL and the selected item type, so the answer for
            // an item type under that URL is reused for every user there while it stays
            // cached.
            var hashkey = string.Format("{0}|CanProvisionExecute", string.Join("|", new[] { webApplicationUrl, treeView.SelectedItem.BaseItemType.ToString() }));
            var ret = cache.AddOrGetExisting(hashkey, () =>  //Func<bool>
            {
                // With no children the loop is skipped and false is cached. Because HasFlag is
                // true when the tested value is zero, a zero BaseItemType would match any child.
                foreach (var child in children)
                {
                    if (child.Command.SupportedItemTypes.HasFlag(treeView.SelectedItem.BaseItemType))
                    {
                        // The login name is fetched only when the factory runs and a matching
                        // command exists; any failure is ignored and LoginName keeps its previous
                        // value.
                        try
                        {
                            //get logged on user
                            BusinessProcessor.LoginName = _csomHelper.GetLoginName(webApplicationUrl);
                        }
                        catch (Exception) { }
                        return true;
                    }
                }
                return false;
            });

            return ret;
        }

        internal static bool CanCreateChannelExecute(string siteCollectionUrl, Guid selectItemId, Internal.Cache cache)
        {
            // Keys have the form
            // "siteCollectionUrl|selectItemId|LoginName|CanCreateChannelExecute"; string.Join
            // writes a null LoginName as an empty segment, giving
            // "url|id||CanCreateChannelExecute".
            var hashkey = string.Format("{0}|CanCreateChannelExecute", string.Join("|", new[] { siteCollectionUrl, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            var ret = cache.AddOrGetExisting(hashkey, () =>  //Func<bool>
            {
                try
                {
                    // The && short-circuits, so the ManageLists request is skipped for sites that
                    // are not Teams site collections; any exception becomes false.
                    return SharePointHelper.IsMicrosoftTeamsSiteCollection(_csomHelper, siteCollectionUrl) && _csomHelper.Has_Effective_Permission(siteCollectionUrl, Microsoft.SharePoint.Client.PermissionKind.ManageLists);
                }
                catch (Exception)
                {
                    return false;
                }
            }
            );
            return ret;
        }

        internal static bool CanAddWebApplicationExecute(string webApplicationUrl, Guid selectItemId)
        {
            var hashkey = string.Format("{0}|CanAddWebApplicationExecute", string.Join("|", new[] { webApplicationUrl, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            // Unlike most checks here, this one uses the shared static _cache rather than a cache
            // from the caller.
            var ret = _cache.AddOrGetExisting(hashkey, () =>  //Func<bool>
            {
                try
                {
                    // Manage Lists, as CanExecute asks for the site, library and site collection entries.
                    return SharePointHelper.IsOffice365SharePoint(webApplicationUrl) && _csomHelper.Has_Effective_Permission(webApplicationUrl, Microsoft.SharePoint.Client.PermissionKind.ManageLists);
                }
                catch (Exception)
                {
                    return false;
                }
            }
            );
            return ret;
        }

      
        internal static bool CanCreateSiteCollectionExecute(string webApplicationUrl, Guid selectItemId, Internal.Cache cache)
        {
            var hashkey = string.Format("{0}|CanCreateSiteCollectionExecute", string.Join("|", new[] { webApplicationUrl, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            var ret = cache.AddOrGetExisting(hashkey, () =>  //Func<bool>
            {
                try
                {
                    // Permission is judged on the tenant admin URL derived from the web
                    // application URL, not on the web application itself.
                    return _csomHelper.Has_Office365_Tenant_Access(SharePointHelper.GetOffice365SharePointAdminUrl(webApplicationUrl));
                }
                catch (Exception)
                {
                    return false;
                }
            }
            );
            return ret;
        }


        internal static bool CanCreateSiteExecute(string url, Guid selectItemId, Internal.Cache cache)
        {
            var hashkey = string.Format("{0}|CanCreateSiteExecute", string.Join("|", new[] { url, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            // ManageWeb is required here rather than ManageLists, and there is no try/catch, so a
            // failing permission request reaches the caller instead of becoming false.
            var ret = cache.AddOrGetExisting(hashkey, () => _csomHelper.Has_Effective_Permission(url, Microsoft.SharePoint.Client.PermissionKind.ManageWeb)  //Func<bool>
            );
            return ret;
        }
        
        internal static bool CanExecute(string url, Guid selectItemId)
        {
            var hashkey = string.Format("{0}|CanExecute", string.Join("|", new[] { url, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            // Same ManageLists test as CanExportExecute, but the "CanExecute" suffix and the
            // shared _cache keep their entries apart.
            var ret = _cache.AddOrGetExisting(hashkey, () => _csomHelper.Has_Effective_Permission(url, Microsoft.SharePoint.Client.PermissionKind.ManageLists)  //Func<bool>
            );
            return ret;
        }

        internal static bool CanExportExecute(string url, Guid selectItemId, Internal.Cache cache)
        {
            var hashkey = string.Format("{0}|CanExportExecute", string.Join("|", new[] { url, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            var ret = cache.AddOrGetExisting(hashkey, () => _csomHelper.Has_Effective_Permission(url, Microsoft.SharePoint.Client.PermissionKind.ManageLists)  //Func<bool>
            );
            return ret;
        }
        
        internal static bool CanCreateLibraryExecute(string siteUrl, Guid selectItemId, Internal.Cache cache)
        {
            var hashkey = string.Format("{0}|CanCreateLibraryExecute", string.Join("|", new[] { siteUrl, selectItemId.ToString("D"), BusinessProcessor.LoginName }));
            var ret = cache.AddOrGetExisting(hashkey, () =>
            {
                 
                try
                {
                    // The registry option is read inside the factory, so it is consulted only when
                    // the cache calls the factory, and a disabled option returns false without
                    // contacting the server.
                    if(Is_DMF_UserOptions_CreateLibraryEnabled()== false)
                    {
                        return false;
                    }

                    return _csomHelper.Has_Effective_Permission(siteUrl, Microsoft.SharePoint.Client.PermissionKind.ManageLists);

                }
                catch (Exception)
                {
                    return false;
                }
            }
            );
            return ret;

        }

        internal static bool Is_DMF_UserOptions_CreateLibraryEnabled()
        {
            var doPromptBeforeDocLibAddition = RegistryHelper.Get_HKEY_CURRENT_USER_RegistryKey_Name_BooleanValue("Software\\RallaVik\\DMF\\UserOptions", "DisplayCreateDocLibButton");
            // A missing value gives null, which counts as disabled; only a stored true enables the
            // button.
            return doPromptBeforeDocLibAddition.HasValue && doPromptBeforeDocLibAddition.Value;
        }
        static PermissionChecker()
        {
            // CsomHelper is built once per process and shared by every check in this class.
            _csomHelper = new CsomHelper(new DmfClientContextFactory());
            _cache = new Internal.Cache(typeof(PermissionChecker), 40);
        }
    }
}
