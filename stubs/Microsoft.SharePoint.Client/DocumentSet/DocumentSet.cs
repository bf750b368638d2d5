// Stand-in for Microsoft.SharePoint.Client.DocumentSet.DocumentSet (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client.DocumentSet
{
    public class DocumentSet : ClientObject
    {
        private DocumentSet(ClientRuntimeContext context) : base(context)
        {
        }

        /// <summary>Creates the document set: a folder whose item has the list's document set content type.</summary>
        public static ClientResult<string> Create(ClientRuntimeContext context, Folder parentFolder, string name, ContentTypeId ctid)
        {
            string decodedName = Uri.UnescapeDataString(name);
            if (parentFolder.Folders.Any(f => f.Name.Equals(decodedName, StringComparison.OrdinalIgnoreCase)))
            {
                InMemoryFarm.Fail($"A document set with the name {decodedName} already exists.");
                return new ClientResult<string>(null);
            }
            ContentType contentType = parentFolder.ParentList?.ContentTypes.FirstOrDefault(ct => ct.StringId.Equals(ctid.StringValue, StringComparison.OrdinalIgnoreCase));
            if (contentType == null)
            {
                InMemoryFarm.Fail("The content type is not a document set content type of the list.");
                return new ClientResult<string>(null);
            }
            Folder folder = parentFolder.Folders.Add(decodedName);
            folder.ListItemAllFields.ContentType = contentType;
            return new ClientResult<string>(folder.ServerRelativeUrl);
        }
    }
}
