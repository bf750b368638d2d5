using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Workers;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>
    /// Copies or moves list items from one folder (or library) to another through the local service's Copy and Move,
    /// carrying the items' properties. Each item's outcome is kept in its FileMoveInfo; CopyMoveCompleted follows the batch.
    /// </summary>
    public class FileCopyMover
    {
        public enum MoveModeEnum
        {
            copy,
            move,
            copyServer,
            moveDMF_DMF,
            CopyWithMetadata,
            SharePointCopy,
            SharePointMove,
        }

        public delegate void CopyMoveCompleteEventHandler(object sender, CopyMoveCompleteArgs e);

        public event CopyMoveCompleteEventHandler CopyMoveCompleted;

        private readonly miveRenFolder _source;
        private readonly miveRenFolder _destination;
        private readonly UIBackgroundWorker _worker;
        private readonly Server _sourceServer;
        private readonly Server _destinationServer;
        private List<miveRenListItem> _items = new List<miveRenListItem>();

        public FileCopyMover(miveRenFolder source, miveRenFolder destination, UIBackgroundWorker worker, Server sourceServer, Server destinationServer)
        {
            _source = source;
            _destination = destination;
            _worker = worker;
            _sourceServer = sourceServer;
            _destinationServer = destinationServer;
        }

        public MoveModeEnum MoveMode { get; set; }

        /// <summary>
        /// The mode a paste takes from the clipboard's "Preferred DropEffect" (the shell's drop effect as four bytes, as
        /// Copy and Cut put it there: copy 1, move 2); null without one.
        /// </summary>
        public static MoveModeEnum? GetMoveMode(object preferredDropEffect)
        {
            if (!(preferredDropEffect is System.IO.Stream stream) || stream.Length < 4)
            {
                return null;
            }

            var bytes = new byte[4];
            stream.Position = 0;
            stream.Read(bytes, 0, 4);
            int effect = BitConverter.ToInt32(bytes, 0);
            return (effect & 1) != 0 ? MoveModeEnum.copy : (effect & 2) != 0 ? MoveModeEnum.move : (MoveModeEnum?)null;
        }

        public List<FileMoveInfo> FileMoveInfos { get; } = new List<FileMoveInfo>();

        /// <summary>A mover for dropping the items (all from the first item's folder) on a tree location.</summary>
        public static async Task<FileCopyMover> CreateAsync(TreeItemVM target, List<FileListItem> items, MoveModeEnum mode, UIBackgroundWorker worker,
            Server sourceServer, Server destinationServer)
        {
            var first = items[0];
            return await Task.Run(() =>
            {
                var sourceClient = new DMFServiceClient(first.ContainerPath, sourceServer);
                var source = new miveRenFolder(sourceClient.GetListDetailsFromFileName(first.ContainerPath), first.ContainerPath, first.SitePath);
                var destination = new miveRenFolder(new DMFServiceClient(target.Path, destinationServer).GetListDetailsFromFileName(target.Path), target.Path, target.WebUrl);
                var listItems = sourceClient.GetListItemsFromPath(first.SitePath, items.ToDictionary(i => i.FullFilePath, i => i.UniqueID), first.ListID);
                return new FileCopyMover(source, destination, worker, sourceServer, destinationServer)
                {
                    MoveMode = mode,
                    _items = (listItems?.ChildNodes.Cast<XmlNode>() ?? Enumerable.Empty<XmlNode>()).Select(miveRenListItem.CreateFromXML).Where(i => i != null).ToList(),
                };
            });
        }

        public Task MoveAsync() => MoveAsync(_items);

        public async Task MoveAsync(List<miveRenListItem> items)
        {
            bool move = MoveMode == MoveModeEnum.move || MoveMode == MoveModeEnum.moveDMF_DMF || MoveMode == MoveModeEnum.SharePointMove;
            var client = new DMFServiceClient(_destination.fullFolderURL, _destinationServer);
            string destinationFolder = _destination.siteRelFolderURL;
            var completed = new List<Guid>();
            for (int i = 0; i < items.Count; i++)
            {
                var item = items[i];
                var info = new FileMoveInfo { sourceItem = item, sourceFolder = _source, fileName = item.FileLeafRef, values = item.Values };
                FileMoveInfos.Add(info);
                _worker?.ReportProgressWithCancelCheck(i * 100 / items.Count, info.fileName);
                string sourceFile = _source.fullFolderURL.TrimEnd('/') + "/" + info.fileName;
                string result = await Task.Run(() => move
                    ? client.Move(_source.siteURL, _source.siteRelFolderURL, sourceFile, _destination.siteURL, destinationFolder, _destination.Title, info.fileName, false,
                        _source.ListUrl == _destination.ListUrl, PropertyXml(info.values))
                    : client.Copy(_source.siteURL, _source.siteRelFolderURL, sourceFile, item.UniqueID, _destination.siteURL, destinationFolder, _destination.Title, info.fileName, false,
                        PropertyXml(info.values)));
                if (result != null && result.StartsWith("Failed", StringComparison.OrdinalIgnoreCase))
                    info.error = new Exception(result);
                else if (Guid.TryParse(item.UniqueID, out var id))
                    completed.Add(id);
            }
            CopyMoveCompleted?.Invoke(this, new CopyMoveCompleteArgs(completed));
        }

        /// <summary>The item's own values (ows_ names without the prefix) as &lt;properties&gt;&lt;property name=".."&gt;.</summary>
        private static string PropertyXml(IDictionary<string, string> values)
        {
            var document = new XmlDocument();
            var root = document.AppendChild(document.CreateElement("properties"));
            foreach (var value in values ?? new Dictionary<string, string>())
            {
                var property = (XmlElement)root.AppendChild(document.CreateElement("property"));
                property.SetAttribute("name", value.Key.StartsWith("ows_") ? value.Key.Substring(4) : value.Key);
                property.InnerText = value.Value ?? string.Empty;
            }
            return document.OuterXml;
        }

        public class FileMoveInfo
        {
            public miveRenListItem sourceItem { get; set; }
            public miveRenFolder sourceFolder { get; set; }
            public string fileName { get; set; }
            public Dictionary<string, string> values { get; set; }
            public List<FieldValue> fieldValues { get; set; }
            public bool cancelled { get; set; }
            public Exception error { get; set; }
        }

        public class CopyMoveCompleteArgs : EventArgs
        {
            public CopyMoveCompleteArgs(List<Guid> uploadedGuids) => UploadedGuids = uploadedGuids;

            public List<Guid> UploadedGuids { get; }
        }
    }
}
