// Stand-in for Shell32.Shell (Windows shell COM object): NameSpace opens a folder of the file system.
using System.IO;

namespace Shell32
{
    public class Shell
    {
        /// <summary>The folder at the given path, or null when there is none (as the shell answers).</summary>
        public Folder NameSpace(object vDir)
        {
            var path = vDir as string;
            return Directory.Exists(path) ? new Folder(path) : null;
        }
    }
}
