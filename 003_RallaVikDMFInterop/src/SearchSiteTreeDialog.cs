/*
 * Wraps the search site tree window, built from the server, site, configuration XML and the server
 * info found for that server. Every instance first runs the private constructor, which adds an
 * assembly-resolve handler to the current AppDomain before the window is created.
 */
using System;
using System.Reflection;
using System.Xml.Linq;
using RallaVik.DMF.Interop.Internal;
using RallaVik.DMF.WPFExtensions.Dialogs;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Represents the DMF Search Site Tree dialog.
    /// </summary>
    public class SearchSiteTreeDialog
    {
        private readonly SearchSiteTree _searchWindow;

        private SearchSiteTreeDialog()
        {
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        public SearchSiteTreeDialog(string server, string site, XDocument configurationdata): this()
        {
            _searchWindow = new SearchSiteTree(server, site, configurationdata, DMFUtilities.ServerCollection.Current[server]);
        }

        /// <summary>
        /// Hands all failed assembly lookups in the domain to the shared helper.
        /// </summary>
        private static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return AssemblyResolveHelper.Resolve(sender, args);
        }

        public bool? ShowDialog()
        {
            return _searchWindow.ShowDialog();
        }
    }
}
