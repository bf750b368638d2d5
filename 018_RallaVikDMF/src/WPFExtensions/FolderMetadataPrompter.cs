using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The prompt for a new or existing folder or document set: its view-model for FolderWindow, and the creation of a
    /// new one in the parent folder through the local service.
    /// </summary>
    public class FolderMetadataPrompter : MetadataPrompterBase
    {
        private static readonly ConditionalWeakTable<FolderViewModel, FolderMetadataPrompter> s_byViewModel = new ConditionalWeakTable<FolderViewModel, FolderMetadataPrompter>();
        private string _listIdOrTitle;
        private string _contentTypeId;

        public FolderViewModel FolderViewModel { get; private set; }

        public string WebUrl { get; private set; }

        /// <summary>The folder itself when editing (given itself or its parent); the parent the new folder goes into otherwise.</summary>
        public string FolderUrl => IsNew || string.IsNullOrEmpty(FileName) || DestinationUrl.TrimEnd('/').EndsWith("/" + FileName)
            ? DestinationUrl : DestinationUrl.TrimEnd('/') + "/" + FileName;

        public bool IsDocumentSet => FolderViewModel.Folder.IsDocumentSet;

        public static async Task<FolderMetadataPrompter> CreateAsync(string folderName, string listUrl, string folderUrl, string listIdOrTitle,
            FolderViewModel.Mode mode, Server server, string contentTypeId = null)
        {
            bool documentSet = mode == FolderViewModel.Mode.NewDocumentSet || mode == FolderViewModel.Mode.EditDocumentSet || mode == FolderViewModel.Mode.EditDocumentSetPerms;
            bool isNew = mode == FolderViewModel.Mode.NewFolder || mode == FolderViewModel.Mode.NewDocumentSet;
            var prompter = new FolderMetadataPrompter
            {
                Server = server,
                FileName = folderName,
                DestinationUrl = folderUrl,
                IsNew = isNew,
                _listIdOrTitle = listIdOrTitle,
                _contentTypeId = contentTypeId,
                WebUrl = await new DMFServiceClient(listUrl, server).GetWebUrlFromUrl(listUrl),
                FolderViewModel = new FolderViewModel
                {
                    ViewMode = mode,
                    Folder = new FolderProperties { Name = folderName ?? (isNew ? DMFLanguageCentre._NewFolder() : string.Empty), IsDocumentSet = documentSet },
                    FolderTypeDisplayName = documentSet ? DMFLanguageCentre._DocumentSet() : DMFLanguageCentre._Folder(),
                    CreateFolderOrDocSetLabel = documentSet ? DMFLanguageCentre._CreateDocumentSet() : DMFLanguageCentre._NewFolder(),
                },
            };
            s_byViewModel.Add(prompter.FolderViewModel, prompter);
            return prompter;
        }

        internal static FolderMetadataPrompter For(FolderViewModel viewModel) =>
            viewModel != null && s_byViewModel.TryGetValue(viewModel, out var prompter) ? prompter : null;

        /// <summary>Creates the new folder (or document set) named in the view-model; false when the service refuses.</summary>
        internal bool CreateFolder()
        {
            string serverRelativeUrl = new Uri(DestinationUrl.TrimEnd('/') + "/" + FolderViewModel.Folder.Name).AbsolutePath;
            int itemId = -1;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => itemId = IsDocumentSet
                ? proxy.CreateNewFolderOrDocSet(WebUrl, serverRelativeUrl, _contentTypeId ?? "0x0120D520", Guid.TryParse(_listIdOrTitle, out var listId) ? listId : Guid.Empty)
                : proxy.CreateNewFolder(WebUrl, serverRelativeUrl));
            return itemId > 0;
        }
    }
}
