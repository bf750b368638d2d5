using System.Threading.Tasks;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Controls.ListItemMetadata
{
    /// <summary>
    /// The metadata prompt for an item of a list (its item content types), shown inline by
    /// PrompterControls.
    /// </summary>
    public class ListItemMetadataPrompter : MetadataPrompter
    {
        private ListItemMetadataPrompter(ImvSpList list, Server server) : base(list, null, server, server)
        {
        }

        public ListItemMetadataViewModel ViewModel { get; private set; }

        public static async Task<ListItemMetadataPrompter> CreateAsync(ISPLocation location)
        {
            var server = location.Server as Server ?? DMFUtilities.ServerCollection.Current[location.ListPath];
            var details = await Task.Run(() => new DMFServiceClient(location.ListPath, server).GetListDetailsFromURL(location.ListPath));
            var list = new miveRenList(details.FirstChild, location.ListPath) { ListUrl = location.ListPath };
            var prompter = new ListItemMetadataPrompter(list, server)
            {
                FileName = location.FileName,
                ContentTypes = await ContentTypeHelper.GetDocumentContentTypesAsync(list, location.ListPath, server, documentsOnly: false),
            };
            await prompter.InitializeAsync();
            prompter.ViewModel = new ListItemMetadataViewModel(prompter);
            return prompter;
        }
    }

    /// <summary>What PrompterControls shows: the prompter's PropertyDiscovery, with or without the content type choice.</summary>
    public class ListItemMetadataViewModel
    {
        internal ListItemMetadataViewModel(ListItemMetadataPrompter prompter) => MetadataPrompter = prompter;

        public ListItemMetadataPrompter MetadataPrompter { get; }

        public bool ShowContentTypeSelection
        {
            set => MetadataPrompter.PropertyDiscovery.ShowContentTypeSelection = value;
        }
    }
}
