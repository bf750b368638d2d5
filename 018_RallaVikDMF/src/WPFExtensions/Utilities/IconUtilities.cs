using System;
using System.Collections.Concurrent;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// The Windows shell icon of a file type. An icon URI is the file name behind the
    /// "WindowsFileIcon:" prefix; the file need not exist, only its extension counts.
    /// </summary>
    public static class FileIconUtility
    {
        public const string FileIconPrefix = "WindowsFileIcon:";

        private static readonly ConcurrentDictionary<string, ImageSource> Cache = new ConcurrentDictionary<string, ImageSource>();

        public static string CreateFileUri(string fileName) => FileIconPrefix + fileName;

        public static ImageSource GetIconForFilename(string fileName, Visual visual) =>
            GetIconForFilename(fileName, DpiHelper.GetDpiScaleForElement(visual));

        /// <summary>The small (16 px) icon, or the large (32 px) one above 150 %; null where the shell has none.</summary>
        public static ImageSource GetIconForFilename(string fileName, double dpiScale)
        {
            if (fileName != null && fileName.StartsWith(FileIconPrefix, StringComparison.Ordinal))
            {
                fileName = fileName.Substring(FileIconPrefix.Length);
            }

            var extension = Path.GetExtension(fileName ?? string.Empty).ToLowerInvariant();
            var large = dpiScale > 1.5;
            return Cache.GetOrAdd(extension + (large ? "|L" : "|S"), _ => LoadShellIcon(extension, large));
        }

        private static ImageSource LoadShellIcon(string extension, bool large)
        {
            try
            {
                var info = new NativeMethods.SHFILEINFO();
                var flags = NativeMethods.SHGFI_ICON | NativeMethods.SHGFI_USEFILEATTRIBUTES |
                            (large ? NativeMethods.SHGFI_LARGEICON : NativeMethods.SHGFI_SMALLICON);
                NativeMethods.SHGetFileInfo("file" + extension, NativeMethods.FILE_ATTRIBUTE_NORMAL, ref info,
                    (uint)Marshal.SizeOf(info), flags);
                if (info.hIcon == IntPtr.Zero) return null;
                try
                {
                    var source = Imaging.CreateBitmapSourceFromHIcon(info.hIcon, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                    source.Freeze();
                    return source;
                }
                finally
                {
                    NativeMethods.DestroyIcon(info.hIcon);
                }
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                return null;
            }
        }
    }

    /// <summary>The DMF application icon.</summary>
    public static class DmfIconUtility
    {
        /// <summary>A new stream holding the icon (.ico); the caller keeps it open while the image uses it.</summary>
        public static MemoryStream GetIconStream()
        {
            var stream = new MemoryStream();
            using (var icon = Properties.Resources.DMFLogo) icon.Save(stream);
            stream.Position = 0;
            return stream;
        }
    }
}
