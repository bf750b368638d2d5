// Stand-in for Microsoft.SharePoint.Client.FolderCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class FolderCollection : ClientObjectCollection<Folder>
    {
        private readonly Folder _parent;

        public FolderCollection(ClientRuntimeContext context, Folder parent) : base(context)
        {
            _parent = parent;
        }

        public Folder Add(string url)
        {
            string name = url.Trim('/');
            Folder existing = Items.FirstOrDefault(f => f.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            return existing ?? AddItem(new Folder(Context) { Name = name, ServerRelativeUrl = _parent.ServerRelativeUrl + "/" + name, ParentList = _parent.ParentList, ParentFolder = _parent });
        }

        public Folder GetByUrl(string url)
        {
            string name = Uri.UnescapeDataString(url.TrimEnd('/').Substring(url.TrimEnd('/').LastIndexOf('/') + 1));
            Folder folder = Items.FirstOrDefault(f => f.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (folder == null)
            {
                InMemoryFarm.Fail("File Not Found.", "System.IO.FileNotFoundException");
                return new Folder(Context) { Missing = true, Name = name };
            }
            return folder;
        }
    }
}
