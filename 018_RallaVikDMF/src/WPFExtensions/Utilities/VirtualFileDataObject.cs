using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using RallaVik.DMF.Types;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// What a drag or copy from the file list carries: the items themselves (for drops inside DMF) and their URLs as
    /// text (for drops elsewhere).
    /// </summary>
    public class VirtualFileDataObject : IDataObject
    {
        private readonly DataObject _data = new DataObject();

        public VirtualFileDataObject(IList<FileListItem> items)
        {
            _data.SetData(DragDropUtilities.DmsItems, items.ToArray());
            _data.SetText(string.Join("\r\n", items.Select(i => i.FullFilePath)));
        }

        public object GetData(string format) => _data.GetData(format);
        public object GetData(Type format) => _data.GetData(format);
        public object GetData(string format, bool autoConvert) => _data.GetData(format, autoConvert);
        public bool GetDataPresent(string format) => _data.GetDataPresent(format);
        public bool GetDataPresent(Type format) => _data.GetDataPresent(format);
        public bool GetDataPresent(string format, bool autoConvert) => _data.GetDataPresent(format, autoConvert);
        public string[] GetFormats() => _data.GetFormats();
        public string[] GetFormats(bool autoConvert) => _data.GetFormats(autoConvert);
        public void SetData(object data) => _data.SetData(data);
        public void SetData(string format, object data) => _data.SetData(format, data);
        public void SetData(Type format, object data) => _data.SetData(format, data);
        public void SetData(string format, object data, bool autoConvert) => _data.SetData(format, data, autoConvert);
    }
}
