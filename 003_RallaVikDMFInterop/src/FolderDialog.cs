/*
 * Presents a folder or document-set creation window to callers. Instances are created only through
 * the static async factories. Each factory awaits FolderMetadataPrompter.CreateAsync, picks a
 * FolderViewModel mode, looks up the server entry for the URL's authority, and wraps the
 * prompter's view model in a FolderWindow. The public constructors all throw. The properties read
 * and write the window's FolderViewModel data context, and ShowDialog runs the window modally.
 */
namespace RallaVik.DMF.Interop
{
    using System;
    using System.ComponentModel;
    using System.Reflection;
    using System.Threading.Tasks;
    using RallaVik.DMF.Interop.Internal;
    using RallaVik.DMF.Interop.Types;
    using RallaVik.DMF.WPFExtensions;
    using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
    using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;

    public class FolderDialog
    {
        /// <summary>
        /// The window whose DataContext holds the FolderViewModel that all properties use.
        /// </summary>
        private readonly FolderWindow _folderWindow;

        private FolderDialog(FolderWindow folderWindow)
        {
            _folderWindow = folderWindow;
            // Every construction adds the static handler to AssemblyResolve again, so the
            // AppDomain resolves assemblies through AssemblyResolveHelper.
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public FolderDialog(string parentUrl, string listIdOrTitle, FolderViewMode mode)
        {
            // Always throws; callers must use CreateAsync instead.
            throw new NotImplementedException("FolderDialog is obsolete. Use CreateAsync.");
        }

        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public FolderDialog(string folderName, string parentUrl, string listIdOrTitle, FolderViewMode mode)
        {
            throw new NotImplementedException("FolderDialog is obsolete. Use CreateAsync.");
        }

        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public FolderDialog(string parentUrl, string listIdOrTitle, bool isDocumentSet, string childWindowHeightKey, string childWindowWidthKey)
        {
            throw new NotImplementedException("FolderDialog is obsolete. Use CreateAsync.");
        }

        public static async Task<FolderDialog> CreateAsync(string parentUrl, string listIdOrTitle, FolderViewMode mode)
        {
            // The mode is mapped by name: Enum.Parse of mode.ToString() throws ArgumentException
            // if FolderViewModel.Mode has no member with that name.
            // GetLeftPart(UriPartial.Authority) keeps only the scheme, host and port of parentUrl,
            // which is the key for the server lookup. A relative or malformed parentUrl makes new
            // Uri throw. parentUrl is passed both as the parent and as the folder URL.
            var prompter = await FolderMetadataPrompter.CreateAsync(null, parentUrl, parentUrl, listIdOrTitle, (FolderViewModel.Mode)Enum.Parse(typeof(FolderViewModel.Mode), mode.ToString()), DMFUtilities.ServerCollection.Current[new Uri(parentUrl).GetLeftPart(UriPartial.Authority)]);
            return new FolderDialog(new FolderWindow(prompter.FolderViewModel, null));
        }

        public static async Task<FolderDialog> CreateAsync(string folderName, string parentUrl, string listIdOrTitle, FolderViewMode mode)
        {
            // Same as above, but folderName is passed first as a preset name.
            var prompter = await FolderMetadataPrompter.CreateAsync(folderName, parentUrl, parentUrl, listIdOrTitle, (FolderViewModel.Mode)Enum.Parse(typeof(FolderViewModel.Mode), mode.ToString()), DMFUtilities.ServerCollection.Current[new Uri(parentUrl).GetLeftPart(UriPartial.Authority)]);
            return new FolderDialog(new FolderWindow(prompter.FolderViewModel, null));
        }

        [Obsolete("Window height is now controlled dynamically to fix multi-monitor DPI issues, use other overload of CreateDialogAsync instead")]
        public static async Task<FolderDialog> CreateAsync(string parentUrl, string listIdOrTitle, bool isDocumentSet, string childWindowHeightKey, string childWindowWidthKey)
        {
            // isDocumentSet chooses NewDocumentSet when true and NewFolder otherwise.
            var prompter = await FolderMetadataPrompter.CreateAsync(null, parentUrl, parentUrl, listIdOrTitle, isDocumentSet ? FolderViewModel.Mode.NewDocumentSet : FolderViewModel.Mode.NewFolder, DMFUtilities.ServerCollection.Current[new Uri(parentUrl).GetLeftPart(UriPartial.Authority)]);
            return new FolderDialog(new FolderWindow(prompter.FolderViewModel, null));
        }

        [Obsolete("Window height is now controlled dynamically to fix multi-monitor DPI issues, use other overload of CreateDialogAsync instead")]
        public static async Task<FolderDialog> CreateAsync(string parentUrl, string listIdOrTitle, bool isDocumentSet, string childWindowHeightKey, string childWindowWidthKey, string contentType)
        {
            // Also forwards contentType to the prompter.
            var prompter = await FolderMetadataPrompter.CreateAsync(null, parentUrl, parentUrl, listIdOrTitle, isDocumentSet ? FolderViewModel.Mode.NewDocumentSet : FolderViewModel.Mode.NewFolder, DMFUtilities.ServerCollection.Current[new Uri(parentUrl).GetLeftPart(UriPartial.Authority)], contentType);
            return new FolderDialog(new FolderWindow(prompter.FolderViewModel, null));
        }

        [Obsolete("Window height is now controlled dynamically to fix multi-monitor DPI issues, use other overload of CreateDialogAsync instead")]
        public static async Task<FolderDialog> CreateAsync(string parentUrl, string listIdOrTitle, bool isDocumentSet, string childWindowHeightKey, string childWindowWidthKey, string contentType, string folderUrl)
        {
            // folderUrl replaces parentUrl as the third argument, but the server is still looked
            // up from parentUrl's authority.
            var prompter = await FolderMetadataPrompter.CreateAsync(null, parentUrl, folderUrl, listIdOrTitle, isDocumentSet ? FolderViewModel.Mode.NewDocumentSet : FolderViewModel.Mode.NewFolder, DMFUtilities.ServerCollection.Current[new Uri(parentUrl).GetLeftPart(UriPartial.Authority)], contentType);
            return new FolderDialog(new FolderWindow(prompter.FolderViewModel, null));
        }

        /// <summary>
        /// Builds the same prompter as the seven-argument CreateAsync, without the window-size
        /// keys.
        /// </summary>
        public static async Task<FolderDialog> CreateDialogAsync(string parentUrl, string listIdOrTitle, bool isDocumentSet, string contentType, string folderUrl)
        {
            var prompter = await FolderMetadataPrompter.CreateAsync(null, parentUrl, folderUrl, listIdOrTitle, isDocumentSet ? FolderViewModel.Mode.NewDocumentSet : FolderViewModel.Mode.NewFolder, DMFUtilities.ServerCollection.Current[new Uri(parentUrl).GetLeftPart(UriPartial.Authority)], contentType);
            return new FolderDialog(new FolderWindow(prompter.FolderViewModel, null));
        }

        private static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // Hands each resolve request straight to AssemblyResolveHelper.
            return AssemblyResolveHelper.Resolve(sender, args);
        }

        public Nullable<bool> ShowDialog()
        {
            // Returns the window's own nullable dialog result.
            return _folderWindow.ShowDialog();
        }

        public string Name
        {
            get
            {
                // The DataContext cast throws InvalidCastException if the window's context is no
                // longer a FolderViewModel.
                return ((FolderViewModel)_folderWindow.DataContext).Folder.Name;
            }
        }

        public string FolderTypeDisplayName
        {
            get
            {
                // Reads and writes go straight to the view model, so changes made before
                // ShowDialog appear in the window.
                return ((FolderViewModel)_folderWindow.DataContext).FolderTypeDisplayName;
            }
            set
            {
                ((FolderViewModel)_folderWindow.DataContext).FolderTypeDisplayName = value;
            }
        }

        public string NewFolderLabel
        {
            get
            {
                // Maps to the view model's CreateFolderOrDocSetLabel.
                return ((FolderViewModel)_folderWindow.DataContext).CreateFolderOrDocSetLabel;
            }
            set
            {
                ((FolderViewModel)_folderWindow.DataContext).CreateFolderOrDocSetLabel = value;
            }
        }
    }
}
