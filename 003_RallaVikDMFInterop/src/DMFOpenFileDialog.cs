using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

using RallaVik.DMF.WPFExtensions.Windows;

using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.Interop.Internal;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// A file dialog that can be used to open a file.
    /// </summary>
    public class DMFOpenFileDialog
    {
        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFOpenFileDialog class.
        /// </summary>
        public DMFOpenFileDialog()
		{
            // Every constructor adds the resolve handler again, so each dialog instance adds one
            // more subscription to the AppDomain event, and none is ever removed.
            AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;
			
			openFileDialog = new OpenDialog();
		}

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFOpenFileDialog class.
        /// </summary>
        /// <param name="filetypes">A List of string containing the file types allowed.</param>
        /// <param name="fileTypeDescription">A string containing the description to use in the file picker.</param>
        public DMFOpenFileDialog(List<string> filetypes, string fileTypeDescription)
        {
            AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;

            openFileDialog = new OpenDialog(filetypes, fileTypeDescription);
        }


        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFOpenFileDialog class.
        /// </summary>
        /// <param name="filetypes">A List of string containing the file types allowed.</param>
        /// <param name="fileTypeDescription">A string containing the description to use in the file picker.</param>
        /// <param name="defaultLocation">The Uri to use by default.</param>
        public DMFOpenFileDialog(List<string> filetypes, string fileTypeDescription, Uri defaultLocation)
        {
            AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;

            openFileDialog = new OpenDialog(filetypes, fileTypeDescription, defaultLocation);
        }

        private readonly OpenDialog openFileDialog;

        static System.Reflection.Assembly currentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return AssemblyResolveHelper.Resolve(sender, args);
        }

        /// <summary>
        /// Gets the file path selected.
        /// </summary>
        [DefaultValue("")]
        public string FilePath
        {
            get
            {
                // Before ShowDialog, or when nothing was chosen, this returns an empty string
                // rather than null.
                if (!HasSelectedItems())
                    return string.Empty;

                // With a multi-selection only the first item's path is returned.
                return openFileDialog.SelectedListItems.First().FullFilePath;
            }
        }

        
        /// <summary>
        /// Gets the RallaVik.DMF.Interop.Types.SpFileListItem selected.
        /// </summary>
        public SpFileListItem SelectedItem
        {
            get
            {
                if (!HasSelectedItems())
                    return null;

                return ProxyObject.WrapObject<SpFileListItem>(openFileDialog.SelectedListItems.First());
            }
        }


        /// <summary>
        /// Gets the selected files.
        /// </summary>
        public System.Collections.Generic.IEnumerable<SpFileListItem> SelectedItems
        {
            get
            {
                if (!HasSelectedItems())
                    return null;

                // Returns null, not an empty list, when nothing is selected.
                return openFileDialog.SelectedListItems.ConvertAll(x => ProxyObject.WrapObject<SpFileListItem>(x)).AsReadOnly();
            }
        }


        /// <summary>
        /// Gets whether the ReadOnly checkbox is checked.
        /// </summary>
        public bool ReadOnly { get { return openFileDialog.ReadOnly;} }

        /// <summary>
        /// Shows the file picker dialog.
        /// </summary>
        public void ShowDialog()
        {
            openFileDialog.ShowDialog();
        }

        private bool HasSelectedItems()
        {
            return (openFileDialog.SelectedListItems != null && openFileDialog.SelectedListItems.Count > 0);
        }

        /// <summary>
        /// Gets or sets the window title.
        /// </summary>
        public string Title { get { return openFileDialog.Title; } set { openFileDialog.Title = value; } }

        /// <summary>
        /// Gets of sets the text of the accept button.
        /// </summary>
        public string AcceptButtonText { get { return openFileDialog.AcceptButtonText; } set { openFileDialog.AcceptButtonText = value; } }

        /// <summary>
        /// Gets or sets whether to show the ReadOnly checkbox.
        /// </summary>
        public bool ShowReadOnlyCheckBox { get { return openFileDialog.ShowReadOnlyCheckBox; } set { openFileDialog.ShowReadOnlyCheckBox = value; } }
    }
}
