using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>The property prompt (metadata controls of a file, folder or item being filed).</summary>
    public class PropertyDiscovery : UserControl, IPropertyDiscovery
    {
        private readonly List<ContentTypeMetadata> _metadata;
        private readonly ComboBox _contentTypes = new ComboBox { DisplayMemberPath = "Name", Margin = new Thickness(0, 0, 0, 6) };
        private readonly CheckBox _reuseProperties = new CheckBox { Margin = new Thickness(0, 6, 0, 0), Visibility = Visibility.Collapsed };
        private readonly ContentControl _fields = new ContentControl();
        private int _fileCount;

        internal PropertyDiscovery(MetadataPrompter prompter, List<ContentTypeMetadata> metadata)
        {
            metadataPrompter = prompter;
            _metadata = metadata;
            OriginalFileName = BaseFileName = Path.GetFileNameWithoutExtension(prompter.FileName ?? string.Empty);
            _contentTypes.ItemsSource = metadata.Select(m => m.ContentType).ToList();
            ShowContentTypeSelection = true;
            _contentTypes.SelectionChanged += (s, e) => SelectedContentType = _contentTypes.SelectedItem as miveRenContentType;
            _reuseProperties.Content = DMFUtilities.DMFLanguageCentre._ReuseValues();
            var panel = new DockPanel();
            DockPanel.SetDock(_contentTypes, Dock.Top);
            DockPanel.SetDock(_reuseProperties, Dock.Bottom);
            panel.Children.Add(_contentTypes);
            panel.Children.Add(_reuseProperties);
            panel.Children.Add(_fields);
            Content = panel;
        }

        public MetadataPrompter metadataPrompter { get; }

        IMetadataPrompter IPropertyDiscovery.MetadataPrompter => metadataPrompter;

        /// <summary>The number of files still to come after this one; with some, the properties can be reused for them.</summary>
        public int FileCount
        {
            get => _fileCount;
            set
            {
                _fileCount = value;
                _reuseProperties.Visibility = value > 0 ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        private miveRenContentType _selectedContentType;

        public miveRenContentType SelectedContentType
        {
            get => _selectedContentType;
            set
            {
                if (_selectedContentType == value) return;
                _selectedContentType = value;
                _contentTypes.SelectedItem = value;
                _fields.Content = value == null ? null : new MetadataControls(FieldValues);
            }
        }

        ISPContentType IPropertyDiscovery.SelectedContentType
        {
            get => SelectedContentType;
            set => SelectedContentType = value as miveRenContentType;
        }

        /// <summary>Whether the content type can be chosen (when there are several).</summary>
        internal bool ShowContentTypeSelection
        {
            set => _contentTypes.Visibility = value && _metadata.Count > 1 ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>The values of the selected content type's fields.</summary>
        public List<FieldValue> FieldValues => _metadata.FirstOrDefault(m => m.ContentType == SelectedContentType)?.Values ?? new List<FieldValue>();

        /// <summary>True when the values are not valid (MetadataControls reports errors).</summary>
        internal bool HasInvalidValues => (_fields.Content as MetadataControls)?.HasInvalidValues == true;

        public bool reuseProperties() => _reuseProperties.IsChecked == true;

        public bool ReuseProperties => reuseProperties();

        public string FileName => metadataPrompter.FileName;

        public string BaseFileName { get; set; }

        public string OriginalFileName { get; set; }

        public string FileExtension => Path.GetExtension(FileName ?? string.Empty);

        public bool FileNameChanged() => BaseFileName != OriginalFileName;

        public bool Cancelled => metadataPrompter.Cancelled;

        public bool IsCopyOrMove => metadataPrompter.CopiedFields != null;

        public bool IsSingleItemOperation => FileCount == 0;

        public IEnumerable<IMetadata> Metadata => _metadata;

        public IServer Server => metadataPrompter.Server;

        public void FocusField(ISPField field) => (_fields.Content as MetadataControls)?.FocusField(field);

        /// <summary>The first descendant of the given type, depth first; null when there is none.</summary>
        public static T FindVisualChild<T>(DependencyObject parent) where T : DependencyObject
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);
                var found = child as T ?? FindVisualChild<T>(child);
                if (found != null)
                    return found;
            }
            return null;
        }

        /// <summary>The field values of one content type.</summary>
        public class ContentTypeMetadata : IMetadata
        {
            public ContentTypeMetadata(miveRenContentType contentType, List<FieldValue> values)
            {
                ContentType = contentType;
                Values = values;
            }

            public miveRenContentType ContentType { get; }

            public List<FieldValue> Values { get; }

            ISPContentType IMetadata.ContentType => ContentType;

            IEnumerable<IFieldValue> IMetadata.FieldValues => Values;
        }
    }
}
