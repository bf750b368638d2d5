/*
 * Hands a SharePoint list or folder picked in the tree view to the desktop sync client found on
 * the machine, by building a client-specific URI and opening it through the shell. AddToSyncClient
 * turns the tree item into a SyncSource holding server, list, optional folder and web,
 * BuildSyncClientUri picks the Groove or OneDrive format, and Process.Start launches the result.
 * The OneDrive path fetches the current user, and the web if the tree gave none, through the local
 * service channel. The client is detected by COM ProgID lookup each time it is asked for.
 */
using RallaVik.DMF.ServiceProxy;
using static RallaVik.DMF.ServiceProxy.LocalServiceClient;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Types;
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using TD = RallaVik.DMF.WPFExtensions.TreeView;
using VM = RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.SharePoint.Types;
using System.Web.UI;
using DMF = RallaVik.DMF;
using miveRenFolder = RallaVik.DMF.SharePointArtifacts.miveRenFolder;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Class FileSyncUtility
    /// </summary>
    public class FileSyncUtility
    {
        /// <summary>
        /// Bundles what URI building needs; Server is resolved from the list's web URL at
        /// construction, while Web is filled in later, from the tree or by a service call.
        /// </summary>
        private class SyncSource
        {
            public Server Server
            {
                get;
            }

            public ImvSPList List
            {
                get;
            }
            public miveRenFolder Folder
            {
                get;
            }

            public miveRenWeb Web { get; set; }

            public SyncSource(ImvSPList list) : this(list, null)
            {
            }

            public SyncSource(ImvSPList list, miveRenFolder folder)
            {
                Server = DMFUtilities.ServerCollection.Current[DMFUtilities.UrlUtility.GetServerUrlFromUrl(list.WebUrl)];
                List = list;
                Folder = folder;
            }
        }

        /// <summary>
        /// Gets the type of the sync client.
        /// </summary>
        public static SyncClientType GetSyncClientType()
        {
            // OneDrive is checked first, so it wins when both ProgIDs are registered.
            if (Type.GetTypeFromProgID("FileSyncClient.FileSyncClient") != null)
                return SyncClientType.OneDrive;
            else if (Type.GetTypeFromProgID("SharePoint.OfflineClient") != null)
                return SyncClientType.Groove;
            else
                return SyncClientType.None;
        }
        /// <summary>
        /// True when no sync client is registered or the DMF setting forces the built-in
        /// take-offline path.
        /// </summary>
        public static bool UseLegacyTakeOffline()
        {
            bool clientExists = GetSyncClientType() != SyncClientType.None;
            bool usesLegacy = DMFUtilities.DMFSettings.Current.UseDMFTakeOffline.Value;
            return !clientExists || usesLegacy;
        }

        /// <summary>
        /// Adds to sync client.
        /// </summary>
        /// <param name="treeItemVM">The tree item vm.</param>
        public static void AddToSyncClient(TreeItemVM treeItemVM)
        {
            var source = CreateSyncSource(treeItemVM);
            if (source == null)
            {
                DMFUtilities.Trace.WriteWarning($"Unable to sync '{treeItemVM.Path}'. (Reason=Invalid tree item type.)");
                return;
            }

            var uri = BuildSyncClientUri(source);
            DMFUtilities.Trace.WriteInformation($"Adding uri to sync client: '{uri.OriginalString}'");
            try
            {
                // Shell execution lets the OS route the custom URI scheme to its registered
                // handler; a Win32Exception is traced and not rethrown.
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(uri.OriginalString) { UseShellExecute = true });
            }
            catch (Win32Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Returns null for tree items that are neither ListVM nor FolderVM, and attaches a web
        /// only when a source was built.
        /// </summary>
        private static SyncSource CreateSyncSource(TreeItemVM treeItemVM)
        {
            SyncSource source = null;

            if (treeItemVM is ListVM listvm)
            {
                source = new SyncSource(listvm.List);
            }
            else if (treeItemVM is FolderVM folderVM)
            {
                source = new SyncSource(folderVM.List, folderVM.Folder);
            }

            // A web found in the tree spares CreateOneDriveUri a service call.
            if(TreeUtils.TryFindParentWeb(treeItemVM, out miveRenWeb web) && source != null)
            {
                source.Web = web;
            }

            return source;
        }

        private static Uri BuildSyncClientUri(SyncSource source)
        {
            // Groove will still try to sync 365 libraries and fail and throw errors.
            if (GetSyncClientType() == SyncClientType.Groove || !(source.Server.Is365.HasValue && source.Server.Is365.Value))
            {
                return CreateGrooveUri(source);
            }
            else
            {
                return CreateOneDriveUri(source);
            }
        }

        private static Uri CreateGrooveUri(SyncSource source)
        {
            // With no folder, the URI opens the whole library.
            var folderPath = "?OPENLIST";
            if (source.Folder != null)
            {
                // Strip Library URI from the whole folder URL
                var rootFolderUrl = source.Folder.FullPathString.Substring(source.List.FullPathString.Length);
                folderPath = @"/" + GrooveUrlEncode(rootFolderUrl) + @"?OPENFOLDER";
            }

            return new Uri($"grvopen://{GrooveUrlEncode(source.List.FullPathString)}/{GrooveUrlEncode(source.List.ID.ToString())}/{101}{folderPath}");
        }

        private static Uri CreateOneDriveUri(SyncSource source)
        {
            // The user is fetched on every call, but the web only when none came from the tree.
            var user = GetCurrentUser(source);
            if (source.Web == null)
                source.Web = GetWeb(source);

            // The "B" format writes each GUID in braces, such as
            // {00000000-0000-0000-0000-000000000000}.
            var uriBuilder = new OneDriveUriBuilder()
            {
                siteId = source.List.SiteID.ToString("B"),
                webId = source.List.WebID.ToString("B"),
                listId = source.List.ID.ToString("B"),
                webUrl = source.List.WebUrl,
                webTitle = source.Web.DisplayText,
                listTitle = source.List.DisplayText,
                userEmail = user.UPN
            };
            if (source.Folder != null)
            {
                uriBuilder.folderId = source.Folder.ID.ToString("B");
                uriBuilder.folderName = source.Folder.DisplayText;
                uriBuilder.folderUrl = source.Folder.FullPathString;
            }

            return uriBuilder.Uri;
        }

        private static SPLiteUser GetCurrentUser(SyncSource source)
        {
            SPLiteUser user = null;

            // The result is captured from the lambda into the local, which stays null if the call
            // never sets it.
            LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                user = proxy.GetCurrentUser(source.List.WebUrl);
            });

            return user;
        }

        private static miveRenWeb GetWeb(SyncSource source)
        {
            miveRenWeb web = null;

            LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                web = proxy.GetLiteWeb(source.List.WebUrl);
            });

            return web;
        }

        /// <summary>
        /// Every character that is not a letter or digit becomes an underscore plus its decimal
        /// code, so "My Docs/x" becomes "My_32Docs_47x"; Unicode letters pass through unchanged.
        /// </summary>
        private static string GrooveUrlEncode(string value)
        {
            return value.ToCharArray()
                .Select(c => char.IsLetterOrDigit(c) ? c.ToString() : $"_{(int)c}")
                .Aggregate(String.Empty, (s, c) => s + c);
        }
    }
}
