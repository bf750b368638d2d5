using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// The metadata prompt for a file going into a folder of a list: the caller sets the content
    /// types, the values the file brings (Values, "ows_" keys, and CopiedFields) and the content
    /// type order; InitializeAsync builds the PropertyDiscovery control that PropertyDiscoveryWindow
    /// shows.
    /// </summary>
    public class MetadataPrompter : MetadataPrompterBase
    {
        /// <summary>A prompt for a file going into the given list or folder (miveRenFolder).</summary>
        public MetadataPrompter(ImvSpList destination, ListsServiceClient listsClient, Server sourceServer, Server destinationServer)
        {
            Server = destinationServer;
            List = destination;
            DestinationUrl = (destination as miveRenFolder)?.fullFolderURL ?? destination?.ListUrl;
        }

        public new List<miveRenContentType> ContentTypes
        {
            get => base.ContentTypes as List<miveRenContentType>;
            set => base.ContentTypes = value;
        }

        public new PropertyDiscovery PropertyDiscovery
        {
            get => base.PropertyDiscovery as PropertyDiscovery;
            private set => base.PropertyDiscovery = value;
        }

        /// <summary>The values copied from the source item (copy / move); they take precedence over Values.</summary>
        public List<FieldValue> CopiedFields { get; set; }

        public bool IsCancelled => Cancelled;

        internal void SetCancelled(bool cancelled) => Cancelled = cancelled;

        /// <summary>
        /// Builds the field values of each content type (in ContentTypeOrder, the others after) and
        /// the control that edits them.
        /// </summary>
        public Task InitializeAsync()
        {
            var contentTypes = OrderedContentTypes();
            var metadata = contentTypes.Select(ct => new PropertyDiscovery.ContentTypeMetadata(ct, ct.Fields.Select(CreateFieldValue).ToList())).ToList();
            PropertyDiscovery = new PropertyDiscovery(this, metadata);
            PropertyDiscovery.SelectedContentType = NamedContentType(contentTypes);
            return Task.CompletedTask;
        }

        /// <summary>
        /// What the prompt would start from, without its control (no prompt is shown): the content type the item names, else
        /// the first, and the values of its fields.
        /// </summary>
        public (miveRenContentType ContentType, List<FieldValue> FieldValues) GetValuesWithoutPrompt()
        {
            var contentType = NamedContentType(OrderedContentTypes());
            return (contentType, contentType?.Fields.Select(CreateFieldValue).ToList() ?? new List<FieldValue>());
        }

        private List<miveRenContentType> OrderedContentTypes() => (ContentTypes ?? new List<miveRenContentType>())
            .OrderBy(ct => ContentTypeOrder.Contains(ct.Id) ? ContentTypeOrder.IndexOf(ct.Id) : int.MaxValue).ToList();

        private miveRenContentType NamedContentType(List<miveRenContentType> contentTypes)
        {
            string contentTypeName = GetValue("ContentType");
            return contentTypes.FirstOrDefault(ct => ct.Name == contentTypeName) ?? contentTypes.FirstOrDefault();
        }

        private FieldValue CreateFieldValue(Field field)
        {
            var copied = CopiedFields?.FirstOrDefault(fv => fv.Field.InternalName == field.InternalName);
            if (copied != null)
                return copied;
            string value = GetValue(field.InternalName);
            var fieldValue = value == null ? new FieldValue(field) : new FieldValue(field, value);
            fieldValue.SetFieldContext(List as ImvSpList, ListItem as miveRenListItem);
            return fieldValue;
        }

        /// <summary>The value the item brings for a column, under its "ows_" or its plain name; null when none.</summary>
        private string GetValue(string internalName)
        {
            if (Values == null) return null;
            return Values.TryGetValue("ows_" + internalName, out var value) || Values.TryGetValue(internalName, out value) ? value : null;
        }
    }
}
