/*
 * Reads a lazily loaded, process-wide XML file of folder templates keyed by menu entry and turns
 * it into slash-separated folder paths. It then creates one such path inside a document set
 * through SharePoint CSOM. GetDisplayName and GetFolders both read the cached XmlDocument, and
 * Reset drops it so the next access reloads from disk. GetFolders picks one matching top-level
 * node, and GetSubFolders and GetInternalSubFolders flatten its tree into leaf paths.
 * CreateFoldersAsync takes a single path and creates each segment in turn under the document set's
 * folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Interop;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet
{
    internal static class FoldersBuilder
    {
        /// <summary>
        /// Shared cache that stays set until Reset, even when it holds an empty document.
        /// </summary>
        private static XmlDocument s_xmlDoc;

        private static XmlDocument XmlDoc
        {
            get
            {
                try
                {
                    if (s_xmlDoc != null)
                    {
                        return s_xmlDoc;
                    }

                    // Assigned before loading, so a missing file leaves an empty document cached.
                    // Its DocumentElement is null, which makes both readers return empty results.
                    s_xmlDoc = new XmlDocument();

                    if (System.IO.File.Exists(FilePaths.StoreDocSetWithFoldersConfigFile))
                    {
                        s_xmlDoc.Load(FilePaths.StoreDocSetWithFoldersConfigFile);
                    }
                }
                catch (Exception ex)
                {
                    Logging.LogError(ex);
                    // A failed load is replaced by an empty document that is also cached, so
                    // loading is not retried until Reset.
                    s_xmlDoc = new XmlDocument();
                }

                return s_xmlDoc;
            }
        }

        internal static void Reset()
        {
            s_xmlDoc = null;
        }

        /// <summary>
        /// Maps each top-level node's second attribute to its first, chosen by position rather than
        /// by attribute name. Nodes with fewer than two attributes are skipped, and Dictionary.Add
        /// throws ArgumentException if two nodes share the same second attribute.
        /// </summary>
        internal static Dictionary<string, string> GetDisplayName()
        {
            var folders = new Dictionary<string, string>();

            var root = XmlDoc.DocumentElement;
            if (root == null)
            {
                return folders;
            }

            foreach (XmlNode node in root)
            {
                if (node?.Attributes != null && node.Attributes.Count >= 2)
                {
                    folders.Add(node.Attributes[1].InnerText, node.Attributes[0].InnerText);
                }
            }

            return folders;
        }

        /// <summary>
        /// Uses only the first top-level node whose second attribute equals selectedMenu and that
        /// has children, then stops. Later matching nodes are ignored, and an unmatched menu
        /// returns an empty list.
        /// </summary>
        internal static List<string> GetFolders(string selectedMenu)
        {
            var folders = new List<string>();

            var root = XmlDoc.DocumentElement;
            if (root == null)
            {
                return folders;
            }

            foreach (XmlNode node in root)
            {
                if (node?.Attributes == null || node.Attributes.Count < 2 || node.Attributes[1].InnerText != selectedMenu || !node.HasChildNodes)
                {
                    continue;
                }

                foreach (var childNode in node.ChildNodes)
                {
                    var subFolders = GetSubFolders((XmlNode)childNode);
                    folders.AddRange(subFolders);
                }

                break;
            }

            return folders;
        }

        /// <summary>
        /// Returns the node's first attribute alone when it has no children; otherwise it returns
        /// one path per leaf beneath it. For example, 'A' with a leaf child 'B' and a child 'C'
        /// that holds 'D' yields 'A/B' and 'A/C/D', and 'A' itself is not emitted. HasChildNodes
        /// also counts text and comment nodes, so such a node with no attributed children yields
        /// nothing.
        /// </summary>
        private static IEnumerable<string> GetSubFolders(XmlNode node)
        {
            var subFolders = new List<string>();

            if (node?.Attributes == null)
            {
                return subFolders;
            }

            if (node.Attributes.Count < 1)
            {
                return subFolders;
            }

            var rootNodeName = node.Attributes[0].InnerText;
            if (!node.HasChildNodes)
            {
                subFolders.Add(rootNodeName);
                return subFolders;
            }

            foreach (XmlNode childNode in node.ChildNodes)
            {
                // Children without attributes, such as text or comment nodes, are skipped.
                if (childNode?.Attributes == null || childNode.Attributes.Count <= 0)
                {
                    continue;
                }

                var nodeName = childNode.Attributes[0].InnerText;

                if (childNode.HasChildNodes)
                {
                    nodeName = rootNodeName + "/" + nodeName;
                    var innerSubFolders = GetInternalSubFolders(nodeName, childNode);
                    subFolders.AddRange(innerSubFolders);
                }
                else
                {
                    nodeName = rootNodeName + "/" + nodeName;
                    subFolders.Add(nodeName);
                }
            }

            return subFolders;
        }

        /// <summary>
        /// Performs the same flattening as the loop above, recursing with the accumulated prefix so
        /// every leaf gets its full path from the root node.
        /// </summary>
        private static IEnumerable<string> GetInternalSubFolders(string rootFolder, XmlNode node)
        {
            var subFolders = new List<string>();

            foreach (XmlNode childNode in node.ChildNodes)
            {
                if (childNode?.Attributes == null || childNode.Attributes.Count <= 0)
                {
                    continue;
                }

                var nodeName = childNode.Attributes[0].InnerText;

                if (childNode.HasChildNodes)
                {
                    nodeName = rootFolder + "/" + nodeName;
                    subFolders.AddRange(GetInternalSubFolders(nodeName, childNode));
                }
                else
                {
                    nodeName = rootFolder + "/" + nodeName;
                    subFolders.Add(nodeName);
                }
            }

            return subFolders;
        }

        /// <summary>
        /// Validates before entering the async method, so an empty path throws synchronously to the
        /// caller rather than inside the returned task.
        /// </summary>
        internal static Task CreateFoldersAsync(ClientContext context, string docSetUrl, string fullFolderUrl)
        {
            if (string.IsNullOrEmpty(fullFolderUrl))
            {
                throw new ArgumentNullException(nameof(fullFolderUrl));
            }

            return CreateFoldersInternalAsync(context, docSetUrl, fullFolderUrl);
        }

        private static async Task CreateFoldersInternalAsync(ClientContext context, string docSetUrl, string fullFolderUrl)
        {
            // Resolves the document set's list item by URL and loads its folder and subfolders in
            // one round trip before creating the path.
            var item = CommonCsomExtensions.GetFolderListItemByUrl(docSetUrl, context);
            context.Load(item);
            context.Load(item.Folder.Folders);
            await context.ExecuteQueryAsync();
            await CreateSubfoldersRecursiveAsync(context, item.Folder, fullFolderUrl);
        }

        private static async Task CreateSubfoldersRecursiveAsync(ClientRuntimeContext context, Folder parentFolder, string fullFolderUrl)
        {
            // Empty entries are dropped, so leading, trailing or doubled slashes add no blank
            // names; a path of only slashes leaves the array empty and indexing it throws
            // IndexOutOfRangeException.
            var folderUrls = fullFolderUrl.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

            var subfolderName = folderUrls[0];
            // Each segment costs one awaited round trip, and the next segment is added beneath the
            // folder just created.
            var newSubfolder = parentFolder.Folders.Add(subfolderName);
            context.Load(newSubfolder);
            await context.ExecuteQueryAsync();

            if (folderUrls.Length <= 1)
            {
                return;
            }

            // For example, 'A/B/C' creates 'A', recurses with 'B/C' under it, and then with 'C'.
            var formattedFolderName = string.Join("/", folderUrls, 1, folderUrls.Length - 1);
            await CreateSubfoldersRecursiveAsync(context, newSubfolder, formattedFolderName);
        }
    }
}
