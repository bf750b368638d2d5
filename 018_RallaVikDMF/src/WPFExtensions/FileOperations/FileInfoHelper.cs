using System;
using System.IO;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    public static class FileInfoHelper
    {
        public enum OfficeFileType
        {
            Unknown,
            Word,
            Excel,
            PowerPoint,
        }

        private static readonly string[] s_word = { ".doc", ".docx", ".docm", ".dot", ".dotx", ".dotm", ".rtf" };
        private static readonly string[] s_excel = { ".xls", ".xlsx", ".xlsm", ".xlsb", ".xlt", ".xltx", ".xltm" };
        private static readonly string[] s_powerPoint = { ".ppt", ".pptx", ".pptm", ".pot", ".potx", ".potm", ".pps", ".ppsx", ".ppsm" };

        public static string NameWithoutExtension(FileInfo file) => Path.GetFileNameWithoutExtension(file.Name);

        public static OfficeFileType Type(FileInfo file)
        {
            string extension = file.Extension;
            bool Is(string[] extensions) => extensions.Contains(extension, StringComparer.OrdinalIgnoreCase);
            return Is(s_word) ? OfficeFileType.Word : Is(s_excel) ? OfficeFileType.Excel : Is(s_powerPoint) ? OfficeFileType.PowerPoint : OfficeFileType.Unknown;
        }
    }
}
