using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Xml;
using System.Xml.Linq;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>Reads list flags from a list's details XML (the "list" element of GetListDetailsFromURL).</summary>
    internal static class ItemTypeUtils
    {
        internal static void SetMetadataNavigationFlags(XmlNode listData, miveRenList list)
        {
            var attributes = (listData?.SelectSingleNode("//list") ?? listData)?.Attributes;
            if (attributes == null || list == null) return;
            list.HasMetadataNavigation = bool.TryParse(attributes.GetNamedItem("metadatanav")?.Value, out var hasNavigation) && hasNavigation;
            list.HideFoldersNode = bool.TryParse(attributes.GetNamedItem("hidefoldersnode")?.Value, out var hideFolders) && hideFolders;
        }
    }

    /// <summary>CAML building helpers.</summary>
    internal static class XmlUtilityHelper
    {
        /// <summary>Joins two conditions with Or; the first one alone when nothing came before.</summary>
        internal static XElement OrElements(XElement left, XElement right) => left == null ? right : new XElement("Or", left, right);

        internal static XmlElement NewElement(string xml)
        {
            var document = new XmlDocument();
            document.LoadXml(xml);
            return document.DocumentElement;
        }
    }

    /// <summary>Cache key prefixes of the service.</summary>
    internal static class CacheStore
    {
        internal const string RestRequestErrorResponse = "RestRequestErrorResponse";
    }

    /// <summary>SharePoint's number formats: Automatic, or a count of decimals from 0 up.</summary>
    internal enum NumberFormatTypes
    {
        Automatic = -1
    }

    /// <summary>Field names of a file system entry (folder) as REST gives them.</summary>
    internal static class SPFileSystemObjectEntryConstants
    {
        internal const string ContentTypeId = "ContentTypeId";
    }

    /// <summary>Query parts of the service's REST requests.</summary>
    internal static class WebRequestConstants
    {
        internal const string LISTITEMALLFIELDSSELECTACTIVITYFOLLOWING =
            "ListItemAllFields?$select=UniqueId,ParentList/Id,File/Author/LoginName&$expand=ParentList,File/Author";
    }

    /// <summary>Which personal sites the tree lists (the user's My Sites option).</summary>
    internal enum MySitesOptions
    {
        AllSites = 0,
        MySiteOnly = 1,
        MySiteAndPeersSites = 2
    }

    /// <summary>
    /// OneDrive's QuickXorHash: each byte is XOR-ed into a 160-bit register at a position that moves 11 bits per
    /// byte, and the data length is XOR-ed into the last 8 bytes.
    /// </summary>
    internal sealed class QuickXorHashAlgorithm : HashAlgorithm
    {
        private const int WidthInBits = 160;
        private const int Shift = 11;
        private byte[] _register = new byte[WidthInBits / 8];
        private long _length;

        public QuickXorHashAlgorithm() => HashSizeValue = WidthInBits;

        public override void Initialize()
        {
            _register = new byte[WidthInBits / 8];
            _length = 0;
        }

        protected override void HashCore(byte[] array, int ibStart, int cbSize)
        {
            for (var i = 0; i < cbSize; i++)
            {
                var bit = (int)((_length + i) * Shift % WidthInBits);
                var value = array[ibStart + i];
                for (var j = 0; j < 8; j++, bit = (bit + 1) % WidthInBits)
                    if ((value >> j & 1) != 0) _register[bit / 8] ^= (byte)(1 << (bit % 8));
            }
            _length += cbSize;
        }

        protected override byte[] HashFinal()
        {
            var result = (byte[])_register.Clone();
            var length = BitConverter.GetBytes(_length);
            for (var i = 0; i < length.Length; i++) result[result.Length - length.Length + i] ^= length[i];
            return result;
        }
    }
}

namespace RallaVik.DMF.Cache
{
    /// <summary>The file items the service has listed, per container (folder) path.</summary>
    public class SPFileItemCache
    {
        private readonly ConcurrentDictionary<string, List<Types.SPFileItem>> _items =
            new ConcurrentDictionary<string, List<Types.SPFileItem>>(StringComparer.OrdinalIgnoreCase);

        public IEnumerable<Types.SPFileItem> FileItems(string containerPath) =>
            containerPath != null && _items.TryGetValue(containerPath, out var items) ? items : Enumerable.Empty<Types.SPFileItem>();
    }
}
