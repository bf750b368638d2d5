// Stand-in for PnP.Framework (not served): the CSOM extension methods 005 calls, over the CSOM stand-in.
using System;
using System.IO;
using System.Linq;
using PnP.Framework.Provisioning.Model;
using PnP.Framework.Provisioning.ObjectHandlers;

namespace Microsoft.SharePoint.Client
{
    public static class WebExtensions
    {
        /// <summary>Adds the template's missing site content types, then its missing lists with their content type bindings.</summary>
        public static void ApplyProvisioningTemplate(this Web web, ProvisioningTemplate template, ProvisioningTemplateApplyingInformation applyingInformation = null)
        {
            int total = template.ContentTypes.Count + template.Lists.Count, step = 0;
            foreach (var contentType in template.ContentTypes)
            {
                applyingInformation?.ProgressDelegate?.Invoke("Content types", ++step, total);
                if (!web.ContentTypes.Any(ct => ct.StringId.Equals(contentType.Id, StringComparison.OrdinalIgnoreCase)))
                    web.ContentTypes.Add(new ContentTypeCreationInformation { Id = contentType.Id, Name = contentType.Name, Description = contentType.Description, Group = contentType.Group });
            }
            foreach (var instance in template.Lists)
            {
                applyingInformation?.ProgressDelegate?.Invoke("Lists", ++step, total);
                List list = web.GetListByTitle(instance.Title) ?? web.Lists.Add(new ListCreationInformation { Title = instance.Title, Url = instance.Url, Description = instance.Description, TemplateType = instance.TemplateType });
                foreach (string id in instance.ContentTypeBindings)
                {
                    ContentType siteContentType = web.AvailableContentTypes.FirstOrDefault(ct => ct.StringId.Equals(id, StringComparison.OrdinalIgnoreCase));
                    if (siteContentType != null && !list.ContentTypeExistsByName(siteContentType.Name))
                        list.ContentTypes.AddExistingContentType(siteContentType);
                }
                list.ContentTypesEnabled = true;
                list.Update();
            }
            web.Context.ExecuteQuery();
        }

        public static bool ListExists(this Web web, string listTitle) => web.GetListByTitle(listTitle) != null;

        public static List GetListByTitle(this Web web, string listTitle)
        {
            web.Context.Load(web.Lists);
            web.Context.ExecuteQuery();
            return web.Lists.FirstOrDefault(l => l.Title.Equals(listTitle, StringComparison.OrdinalIgnoreCase));
        }
    }

    public static class ListExtensions
    {
        public static bool ContentTypeExistsByName(this List list, string contentTypeName) => list.GetContentTypeByName(contentTypeName) != null;

        public static ContentType GetContentTypeByName(this List list, string contentTypeName) =>
            list.ContentTypes.FirstOrDefault(ct => ct.Name.Equals(contentTypeName, StringComparison.OrdinalIgnoreCase));

        public static void RemoveContentTypeByName(this List list, string contentTypeName)
        {
            list.GetContentTypeByName(contentTypeName)?.DeleteObject();
            list.Context.ExecuteQuery();
        }
    }

    public static class FileFolderExtensions
    {
        public static bool FolderExists(this Folder folder, string folderName) =>
            folder.Folders.Any(f => f.Name.Equals(folderName, StringComparison.OrdinalIgnoreCase));

        public static Folder CreateFolder(this Folder folder, string folderName)
        {
            Folder created = folder.Folders.Add(folderName);
            folder.Context.ExecuteQuery();
            return created;
        }

        public static Folder CreateDocumentSet(this Folder folder, string documentSetName, ContentTypeId contentTypeId)
        {
            DocumentSet.DocumentSet.Create(folder.Context, folder, documentSetName, contentTypeId);
            folder.Context.ExecuteQuery();
            return folder.Folders.FirstOrDefault(f => f.Name.Equals(documentSetName, StringComparison.OrdinalIgnoreCase));
        }

        public static File UploadFile(this Folder folder, string fileName, Stream stream, bool overwriteIfExists = false)
        {
            File file = folder.Files.Add(new FileCreationInformation { Url = fileName, ContentStream = stream, Overwrite = overwriteIfExists });
            folder.Context.ExecuteQuery();
            return file;
        }
    }
}
