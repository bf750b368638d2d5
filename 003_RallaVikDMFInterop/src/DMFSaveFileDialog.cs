using System;
using System.Collections.Generic;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Windows;

using RallaVik.DMF.Interop.Types;
using miveRenFileLocation = RallaVik.DMF.Interop.Types.miveRenFileLocation;
using System.Windows;
using RallaVik.DMF.Interop.Internal;

namespace RallaVik.DMF.Interop
{
	/// <summary>
	/// A file dialog that can be used to save a file.
	/// </summary>
    public class DMFSaveFileDialog
	{
        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFSaveFileDialog class.
        /// </summary>
		public DMFSaveFileDialog()
		{
		    // The assembly resolver is hooked before the dialog is created, so types loaded while
		    // constructing SaveDialog can be resolved by the helper.
		    AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;
		    dialog = new SaveDialog();
		}

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFSaveFileDialog class.
        /// </summary>
        /// <param name="fileName">The file name to use in the dialog.</param>
        /// <param name="fileNameLocked">Whether the file name is editable in the dialog.</param>
        /// <param name="fileTypes">The file types to allow. If null, the system will add .docx by default.</param>
        public DMFSaveFileDialog(string fileName, bool fileNameLocked, 
            List<string> fileTypes = null)
        {
            AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;
            // Passes an empty default type and no location. A null fileTypes argument is handed on
            // as is.
            dialog = new SaveDialog(fileName, fileNameLocked, fileTypes, string.Empty, null);
		}

        static System.Reflection.Assembly currentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return AssemblyResolveHelper.Resolve(sender, args);
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFSaveFileDialog class.
        /// </summary>
        /// <param name="fileName">The file name to use in the dialog.</param>
        /// <param name="fileTypes">The file types to allow. If null, the system will add .docx by default.</param>
        /// <param name="defaultType">The default file type to use.</param>
        /// <param name="fileNameLocked">Whether the file name is editable in the dialog.</param>
        public DMFSaveFileDialog(string fileName, List<string> fileTypes, 
            string defaultType, bool fileNameLocked = false) :
            this(fileName, fileTypes, defaultType, fileNameLocked, null)
        {
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFSaveFileDialog class.
        /// </summary>
        /// <param name="fileName">The file name to use in the dialog.</param>
        /// <param name="fileTypes">The file types to allow. If null, the system will add .docx by default.</param>
        /// <param name="defaultType">The default file type to use.</param>
        /// <param name="fileNameLocked">Whether the file name is editable in the dialog.</param>
        /// <param name="defaultLocation">The Uri to use by default.</param>
        public DMFSaveFileDialog(string fileName, List<string> fileTypes, 
            string defaultType, bool fileNameLocked, Uri defaultLocation)
        {
            AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;
            dialog = new SaveDialog(fileName, fileTypes, defaultType, fileNameLocked, defaultLocation, null);
        }

        private readonly SaveDialog dialog;


        /// <summary>
        /// Gets the RallaVik.DMF.Interop.Types.miveRenFileLocation for the selected file.
        /// </summary>
        public miveRenFileLocation FileLocation
        {
            get
            {
                // An empty list URL is taken to mean that no location was chosen, and the property
                // returns null instead of a partially filled location.
                return string.IsNullOrEmpty(dialog.ListFullURL) ? null : 
                    new miveRenFileLocation
                        {
                            FileName = dialog.FileName, 
                            FullUrl = dialog.FullURL, 
                            ListFullUrl = dialog.ListFullURL, 
                            Server = ProxyObject.WrapObject<Types.Server>(dialog.Server), 
                            ListName = dialog.ListName, 
                            Site = dialog.Site
                        };
            }
        }


        /// <summary>
        /// Shows the save dialog.
        /// </summary>
        public void ShowDialog()
        {
            dialog.ShowDialog();
        }
	}
}
