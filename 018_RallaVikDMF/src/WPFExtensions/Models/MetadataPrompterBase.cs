using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// What a metadata prompt works on (the destination, its list, the values being set), as handed to the
    /// IMetadataProvider plug-ins. The prompts for files, folders and list items derive from it.
    /// </summary>
    public abstract class MetadataPrompterBase : IMetadataPrompter
    {
        public bool Cancelled { get; protected set; }
        public IList<string> ContentTypeOrder { get; set; } = new List<string>();
        public IEnumerable<IFieldValue> FieldValues => PropertyDiscovery?.Metadata.FirstOrDefault(m => m.ContentType == PropertyDiscovery.SelectedContentType)?.FieldValues ?? Enumerable.Empty<IFieldValue>();
        public string FileName { get; set; }
        public bool IsDMFLite => Server?.IsLiteServer == true;
        public IDictionary<string, string> Values { get; set; } = new Dictionary<string, string>();
        public Server Server { get; protected set; }
        IServer IMetadataPrompter.DestinationServer => Server;
        IServer IMetadataPrompter.SourceServer => Server;
        public ISPList List { get; protected set; }
        public IEnumerable<IFileUpload> PendingItems => Enumerable.Empty<IFileUpload>();
        public IPropertyDiscovery PropertyDiscovery { get; protected set; }
        public ISPListItem ListItem { get; set; }
        public IEnumerable<ISPContentType> ContentTypes { get; protected set; } = Enumerable.Empty<ISPContentType>();
        public bool IsFirstItem => true;
        public bool IsNew { get; protected set; }
        public string DestinationUrl { get; protected set; }
    }
}
