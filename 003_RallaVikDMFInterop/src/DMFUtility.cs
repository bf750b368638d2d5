/*
 * Static helpers that give host code access to DMF state and services. GetActiveMode finds the
 * tree view that governs a UI element and maps its mode onto Types.TreeMode. It looks first in an
 * enclosing TreeAndFiles ancestor and otherwise asks the add-in. GetServer and GetServers read the
 * shared ServerCollection and hand its entries out wrapped as interop Server proxies. The other
 * methods pass straight through to theme, URL and service-channel helpers.
 */
using RallaVik.DMF.Outlook;
using System;
using System.Diagnostics;
using System.Windows;
using DMFUtilities;
using Server = RallaVik.DMF.ServiceTypes.Server;
using RallaVik.DMF.ServiceTypes;
using System.Collections.Generic;
using RallaVik.DMF.Interop.Internal;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.Interop
{
	public static class DMFUtility
	{
        /// <summary>
        /// Get the active mode from the perspective of the caller's location in the UI. TreeMode.Locations will be returned when the caller is outside the UI.
        /// </summary>
        /// <param name="source">The UI element from where the caller is executing.</param>
        /// <returns>TreeMode</returns>
        public static Types.TreeMode GetActiveMode(DependencyObject source)
        {
            var mode = Types.TreeMode.Unknown;

            try
            {
                WPFExtensions.TreeView.TreeView treeView = null;

                var treeAndFiles = source.FindParent<TreeAndFiles>();

                if (treeAndFiles != null)
                {
                    treeView = treeAndFiles.FindChild<WPFExtensions.TreeView.TreeView>();
                }
                else if (System.Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName.Equals("OUTLOOK.EXE", StringComparison.OrdinalIgnoreCase))
                {
                    // Outside a TreeAndFiles host, the tree view is taken from the add-in only
                    // when the current process's main module is OUTLOOK.EXE, compared
                    // case-insensitively; otherwise treeView stays null.
                    treeView = AddinModule.Current.GetDmfTreeView();
                }

                // The mode is carried across enum types by name: CurrentMode is turned into a
                // string and parsed as Types.TreeMode. If parsing fails, TryParse has already set
                // mode to the default TreeMode value, and the final return gives that value.
                if (treeView != null
                    &&
                    Enum.TryParse(Convert.ToString(treeView.CurrentMode), out mode))
                {
                    return mode;
                }
            }
            catch (Exception ex)
            {
                // Failures are logged rather than thrown, so the caller still gets a mode back.
                Logging.LogError(ex);
            }

            return mode;
        }

        public static Interop.Types.Server GetServer(string webAppUrl)
        {
            var server = DMFUtilities.ServerCollection.Current[webAppUrl];

            // A URL with no entry in the collection yields null rather than an empty proxy.
            return (server != null) ? ProxyObject.WrapObject<RallaVik.DMF.Interop.Types.Server>(server) : null;
        }

        public static IEnumerable<Interop.Types.Server> GetServers()
        {
            return DMFUtilities.ServerCollection.Current.GetServers().ConvertAll(x => ProxyObject.WrapObject<RallaVik.DMF.Interop.Types.Server>(x));
        }

        public static void ChangeThemeBaseColor(System.Windows.Window window, RallaVik.DMF.Interop.ThemeBaseColor themeBaseColor)
        {
            if(themeBaseColor == ThemeBaseColor.Dark)
            {
                RallaVik.DMF.WPFExtensions.Utilities.ThemeHelper.SetDarkThemeBaseColor(window);
            }
            else
            {
                RallaVik.DMF.WPFExtensions.Utilities.ThemeHelper.SetLightThemeBaseColor(window);
            }
        }

        public static Uri CreateUri(string url)
        {
            return DMFUtilities.UrlUtility.CreateUri(url);
        }

		public static void ReloadUserOptions()
		{
			ServiceProxy.ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy =>
			{
				proxy.ReloadUserOptions();
			});
		}
	}
}
