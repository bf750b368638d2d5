/*
 * Wraps the location picker window and exposes its selection, owner and title. The private
 * constructor hooks the AppDomain assembly-resolve handler before the window is built, as every
 * public constructor chains to it.
 */
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.Interop.Internal;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Dialogs;
using System;
using System.Reflection;
using System.Windows;

namespace RallaVik.DMF.Interop
{
    public class SelectLocationDialog
    {
        private readonly SelectLocation _selectLocationWindow;

        private SelectLocationDialog()
        {
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        public SelectLocationDialog(string initialpath): this()
        {
            _selectLocationWindow = new SelectLocation(initialpath);
        }

        private static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return AssemblyResolveHelper.Resolve(sender, args);
        }

        public bool? ShowDialog()
        {
            return _selectLocationWindow.ShowDialog();
        }

        public string SelectedLocation
        {
            // Only the path of the chosen location is returned; the server is read separately
            // through SelectedServer.
            get { return _selectLocationWindow.SelectedLocation.Path; }
        }

        public Server SelectedServer
        {
            // The server is looked up by the selection's web application URL, not its full path,
            // and wrapped; a null lookup result gives null.
            get { return ProxyObject.WrapObject<Server>(DMFUtilities.ServerCollection.Current[_selectLocationWindow.SelectedLocation.WebAppUrl]); }
        }

        public Window Owner
        {
            // Owner and Title forward straight to the window, so they can be set before ShowDialog
            // is called.
            get => _selectLocationWindow.Owner;
            set => _selectLocationWindow.Owner = value;
        }
        
        public string Title
        {
            get => _selectLocationWindow.Title;
            set => _selectLocationWindow.Title = value;
        }
    }
}
