using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions.Controls.ListItemMetadata
{
    /// <summary>Shows the metadata prompt of a ListItemMetadataPrompter inline.</summary>
    public class PrompterControls : UserControl
    {
        public PrompterControls(ListItemMetadataViewModel viewModel)
        {
            ViewModel = viewModel;
            Content = viewModel.MetadataPrompter.PropertyDiscovery;
        }

        public ListItemMetadataViewModel ViewModel { get; }

        public ListItemMetadataPrompter MetadataPrompter => ViewModel.MetadataPrompter;
    }
}
