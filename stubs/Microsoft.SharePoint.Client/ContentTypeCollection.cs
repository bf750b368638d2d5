// Stand-in for Microsoft.SharePoint.Client.ContentTypeCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class ContentTypeCollection : ClientObjectCollection<ContentType>
    {
        private readonly List _list;

        public ContentTypeCollection(ClientRuntimeContext context, List list = null) : base(context)
        {
            _list = list;
        }

        public ContentType GetById(string contentTypeId)
        {
            ContentType contentType = Items.FirstOrDefault(ct => ct.StringId.Equals(contentTypeId, StringComparison.OrdinalIgnoreCase));
            if (contentType == null)
            {
                InMemoryFarm.Fail("Content type not found: " + contentTypeId);
                return new ContentType(Context) { Missing = true, Id = new ContentTypeId(contentTypeId) };
            }
            return contentType;
        }

        /// <summary>Adds a site content type to a list: the list's copy gets a child id and the site type's fields.</summary>
        public ContentType AddExistingContentType(ContentType contentType)
        {
            ContentType copy = new ContentType(Context)
            {
                Id = new ContentTypeId(contentType.StringId + "00" + Guid.NewGuid().ToString("N").ToUpperInvariant()),
                Name = contentType.Name,
                Description = contentType.Description,
                Group = contentType.Group,
                DocumentTemplate = contentType.DocumentTemplate,
            };
            foreach (Field field in contentType.Fields)
            {
                copy.Fields.Items.Add(_list != null ? _list.Fields.Add(field) : field);
            }
            copy.FieldLinks.Items.AddRange(contentType.FieldLinks.Select(l => new FieldLink(Context) { Id = l.Id, Name = l.Name, DisplayName = l.DisplayName, Hidden = l.Hidden, Required = l.Required, ReadOnly = l.ReadOnly }));
            return AddItem(copy);
        }

        public ContentType Add(ContentTypeCreationInformation parameters)
        {
            ContentType contentType = new ContentType(Context) { Id = new ContentTypeId(parameters.Id), Name = parameters.Name, Description = parameters.Description, Group = parameters.Group };
            return AddItem(contentType);
        }
    }
}
