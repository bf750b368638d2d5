// Stand-in for Microsoft.SharePoint.Client.FileCollection (SharePoint CSOM, not served here).
using System;
using System.IO;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class FileCollection : ClientObjectCollection<File>
    {
        private readonly Folder _folder;

        public FileCollection(ClientRuntimeContext context, Folder folder) : base(context)
        {
            _folder = folder;
        }

        /// <summary>Stores the uploaded content; an existing file is replaced only when Overwrite is set.</summary>
        public File Add(FileCreationInformation parameters)
        {
            string name = parameters.Url.Substring(parameters.Url.LastIndexOf('/') + 1);
            File existing = Items.FirstOrDefault(f => f.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (existing != null && !parameters.Overwrite)
            {
                InMemoryFarm.Fail($"A file with the name {_folder.ServerRelativeUrl}/{name} already exists.", "Microsoft.SharePoint.SPFileCollisionException");
                return existing;
            }
            using (MemoryStream memory = new MemoryStream())
            {
                if (parameters.ContentStream != null)
                {
                    parameters.ContentStream.CopyTo(memory);
                }
                else if (parameters.Content != null)
                {
                    memory.Write(parameters.Content, 0, parameters.Content.Length);
                }
                string url = _folder.ServerRelativeUrl + "/" + name;
                File file = existing ?? AddItem(_folder.ParentList?.ParentWeb?.Site?.TakeMissingFile(url) ?? new File(Context));
                file.Name = name;
                file.ServerRelativeUrl = url;
                file.ParentFolder = _folder;
                if (file.Missing)
                {
                    // the object asked for at this URL before the file was there; so is its item
                    file.Missing = false;
                    _ = file.ItemIfMade != null ? file.ListItemAllFields : null;
                }
                file.SetContent(memory.ToArray());
                return file;
            }
        }

        public File AddUsingPath(ResourcePath path, FileCollectionAddParameters parameters, Stream contentStream)
        {
            return Add(new FileCreationInformation { Url = path.DecodedUrl, Overwrite = parameters.Overwrite, ContentStream = contentStream });
        }
    }
}
