using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using ComTypes = System.Runtime.InteropServices.ComTypes;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Reads virtual files dropped from another program (Outlook attachments and mails): GetData("FileGroupDescriptorW")
    /// or ("FileGroupDescriptor") gives their names, GetData("FileContents") one MemoryStream per file, in the same
    /// order. Other formats come from the drop's own data object.
    /// </summary>
    public class DroppedDataObject
    {
        private readonly System.Windows.IDataObject _data;

        public DroppedDataObject(System.Windows.IDataObject data) => _data = data;

        public object GetData(string format)
        {
            switch (format)
            {
                case "FileGroupDescriptorW":
                    return ReadNames(_data.GetData(format) as MemoryStream, 592, 72, Encoding.Unicode, 520);
                case "FileGroupDescriptor":
                    return ReadNames(_data.GetData(format) as MemoryStream, 332, 72, Encoding.Default, 260);
                case "FileContents":
                    int count = Math.Max(((string[])GetData("FileGroupDescriptorW")).Length, ((string[])GetData("FileGroupDescriptor")).Length);
                    return Enumerable.Range(0, count).Select(ReadContents).ToArray();
                default:
                    return _data.GetData(format);
            }
        }

        /// <summary>FILEGROUPDESCRIPTOR: a count, then one descriptor per file whose name starts at nameOffset.</summary>
        private static string[] ReadNames(MemoryStream descriptor, int size, int nameOffset, Encoding encoding, int nameBytes)
        {
            if (descriptor == null)
                return new string[0];
            byte[] bytes = descriptor.ToArray();
            return Enumerable.Range(0, BitConverter.ToInt32(bytes, 0))
                .Select(i => encoding.GetString(bytes, 4 + i * size + nameOffset, nameBytes).Split('\0')[0])
                .ToArray();
        }

        /// <summary>The contents of the file at that index, asked for through COM as a stream or global memory.</summary>
        private MemoryStream ReadContents(int index)
        {
            var format = new ComTypes.FORMATETC
            {
                cfFormat = (short)System.Windows.DataFormats.GetDataFormat("FileContents").Id,
                dwAspect = ComTypes.DVASPECT.DVASPECT_CONTENT,
                lindex = index,
                tymed = ComTypes.TYMED.TYMED_ISTREAM | ComTypes.TYMED.TYMED_HGLOBAL,
            };
            ((ComTypes.IDataObject)_data).GetData(ref format, out ComTypes.STGMEDIUM medium);
            try
            {
                var result = new MemoryStream();
                if (medium.tymed == ComTypes.TYMED.TYMED_ISTREAM)
                {
                    var stream = (ComTypes.IStream)Marshal.GetObjectForIUnknown(medium.unionmember);
                    stream.Stat(out ComTypes.STATSTG stat, 1);
                    var buffer = new byte[stat.cbSize];
                    stream.Read(buffer, buffer.Length, IntPtr.Zero);
                    result.Write(buffer, 0, buffer.Length);
                    Marshal.ReleaseComObject(stream);
                }
                else
                {
                    IntPtr pointer = GlobalLock(medium.unionmember);
                    var buffer = new byte[(int)GlobalSize(medium.unionmember)];
                    Marshal.Copy(pointer, buffer, 0, buffer.Length);
                    GlobalUnlock(medium.unionmember);
                    result.Write(buffer, 0, buffer.Length);
                }
                result.Position = 0;
                return result;
            }
            finally
            {
                ReleaseStgMedium(ref medium);
            }
        }

        [DllImport("ole32.dll")]
        private static extern void ReleaseStgMedium(ref ComTypes.STGMEDIUM medium);

        [DllImport("kernel32.dll")]
        private static extern IntPtr GlobalLock(IntPtr handle);

        [DllImport("kernel32.dll")]
        private static extern bool GlobalUnlock(IntPtr handle);

        [DllImport("kernel32.dll")]
        private static extern UIntPtr GlobalSize(IntPtr handle);
    }
}
