// Stand-in for Shell32.Folder (Windows shell COM object). Only the detail columns the file system can
// give are filled: 0 name, 1 size, 3 date modified; every other column is empty, as for an unknown column.
using System.Globalization;
using System.IO;

namespace Shell32
{
    public class Folder
    {
        private readonly string _path;

        internal Folder(string path) { _path = path; }

        public FolderItem ParseName(string bName)
        {
            var full = Path.Combine(_path, bName);
            return File.Exists(full) || Directory.Exists(full) ? new FolderItem(full) : null;
        }

        public string GetDetailsOf(object vItem, int iColumn)
        {
            var item = vItem as FolderItem;
            if (item == null) return string.Empty;
            var info = new FileInfo(item.Path);
            switch (iColumn)
            {
                case 0: return info.Name;
                case 1: return info.Exists ? info.Length.ToString(CultureInfo.CurrentCulture) : string.Empty;
                case 3: return info.LastWriteTime.ToString(CultureInfo.CurrentCulture);
                default: return string.Empty;
            }
        }
    }
}
