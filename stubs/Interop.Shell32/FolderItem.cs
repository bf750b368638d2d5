// Stand-in for Shell32.FolderItem (Windows shell COM object).
namespace Shell32
{
    public class FolderItem
    {
        internal FolderItem(string path) { Path = path; }

        public string Path { get; }
    }
}
