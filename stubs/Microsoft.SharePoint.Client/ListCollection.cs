// Stand-in for Microsoft.SharePoint.Client.ListCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class ListCollection : ClientObjectCollection<List>
    {
        private readonly Web _web;

        public ListCollection(ClientRuntimeContext context, Web web) : base(context)
        {
            _web = web;
        }

        public List GetByTitle(string title)
        {
            return Items.FirstOrDefault(l => l.Title.Equals(title, StringComparison.OrdinalIgnoreCase)) ?? NotFound($"List '{title}' does not exist at site with URL '{_web?.Url}'.");
        }

        public List GetById(Guid id)
        {
            return Items.FirstOrDefault(l => l.Id == id) ?? NotFound("List does not exist.");
        }

        /// <summary>Creates the list with its root folder, default content type and default view.</summary>
        public List Add(ListCreationInformation parameters)
        {
            string segment = string.IsNullOrWhiteSpace(parameters.Url) ? parameters.Title : parameters.Url.Trim('/');
            string rootUrl = _web.ServerRelativeUrl.TrimEnd('/') + "/" + segment;
            if (Items.Any(l => l.Title.Equals(parameters.Title, StringComparison.OrdinalIgnoreCase) || l.RootFolder.ServerRelativeUrl.Equals(rootUrl, StringComparison.OrdinalIgnoreCase)))
            {
                InMemoryFarm.Fail($"A list, survey, discussion board, or document library with the specified title already exists in this Web site.", "Microsoft.SharePoint.SPException");
                return new List(Context) { Missing = true, Title = parameters.Title };
            }
            bool library = parameters.TemplateType == 101;
            List list = new List(_web.Context)
            {
                Id = Guid.NewGuid(),
                Title = parameters.Title,
                Description = parameters.Description ?? string.Empty,
                BaseTemplate = parameters.TemplateType,
                BaseType = library ? BaseType.DocumentLibrary : BaseType.GenericList,
                ParentWeb = _web,
            };
            list.RootFolder = new Folder(_web.Context) { Name = segment, ServerRelativeUrl = rootUrl, ParentList = list };
            list.RootFolder.Properties["vti_listname"] = list.Id.ToString("B");
            list.DocumentTemplateUrl = library ? rootUrl + "/Forms/template.dotx" : null;
            list.Fields.AddItem(Field.Create(_web.Context, Guid.Parse("fa564e0f-0c70-4ab9-b863-0177e6ddd247"), "Title", "Title", "Text"));
            ContentType contentType = new ContentType(_web.Context) { Name = library ? "Document" : "Item", Id = new ContentTypeId((library ? "0x0101" : "0x01") + "00" + Guid.NewGuid().ToString("N").ToUpperInvariant()) };
            contentType.Fields.Items.AddRange(list.Fields);
            list.ContentTypes.AddItem(contentType);
            list.Views.AddItem(new View(_web.Context) { Id = Guid.NewGuid(), Title = library ? "All Documents" : "All Items", DefaultView = true, ParentList = list });
            return AddItem(list);
        }

        private List NotFound(string message)
        {
            InMemoryFarm.Fail(message);
            return new List(Context) { Missing = true };
        }
    }
}
