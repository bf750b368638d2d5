/*
 * Static helpers for the local service: turning a SharePoint client permission mask into
 * SPBasePermissions flags, classifying server URLs, parsing version strings, and gzip compression
 * of strings. The two permission methods share one read-only mapping table, and the high/low
 * overload feeds the 64-bit one. The server checks resolve a server URL through UrlUtility, look
 * it up, and fall back to a fixed answer when anything fails. DecompressString relies on a private
 * helper that reads a stream into a growing buffer.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Web;
using RallaVik.DMF.SharePointArtifacts;
using System.Net.Http;
using DMFUtilities;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// Has no instance state; every member is static, and the only shared state is the permission
    /// table.
    /// </summary>
    public class ServiceUtils
    {
        #region Private Fields

        /// <summary>
        /// Pairs each client permission kind with the SPBasePermissions flag of the same name. A
        /// kind whose numeric value is N is read from bit N-1 of the mask, and bits for kinds not
        /// listed here are dropped during conversion.
        /// </summary>
        private static readonly Dictionary<Microsoft.SharePoint.Client.PermissionKind, SPBasePermissions>
            s_permissionMappings = new Dictionary<Microsoft.SharePoint.Client.PermissionKind, SPBasePermissions>
            {
                {Microsoft.SharePoint.Client.PermissionKind.AddAndCustomizePages, SPBasePermissions.AddAndCustomizePages},
                {Microsoft.SharePoint.Client.PermissionKind.AddDelPrivateWebParts,SPBasePermissions.AddDelPrivateWebParts},
                {Microsoft.SharePoint.Client.PermissionKind.AddListItems,SPBasePermissions.AddListItems},
                {Microsoft.SharePoint.Client.PermissionKind.AnonymousSearchAccessList,SPBasePermissions.AnonymousSearchAccessList},
                {Microsoft.SharePoint.Client.PermissionKind.AnonymousSearchAccessWebLists,SPBasePermissions.AnonymousSearchAccessWebLists},
                {Microsoft.SharePoint.Client.PermissionKind.ApplyStyleSheets,SPBasePermissions.ApplyStyleSheets},
                {Microsoft.SharePoint.Client.PermissionKind.ApplyThemeAndBorder,SPBasePermissions.ApplyThemeAndBorder},
                {Microsoft.SharePoint.Client.PermissionKind.ApproveItems,SPBasePermissions.ApproveItems},
                {Microsoft.SharePoint.Client.PermissionKind.BrowseDirectories,SPBasePermissions.BrowseDirectories},
                {Microsoft.SharePoint.Client.PermissionKind.BrowseUserInfo,SPBasePermissions.BrowseUserInfo},
                {Microsoft.SharePoint.Client.PermissionKind.CancelCheckout,SPBasePermissions.CancelCheckout},
                {Microsoft.SharePoint.Client.PermissionKind.CreateAlerts,SPBasePermissions.CreateAlerts},
                {Microsoft.SharePoint.Client.PermissionKind.CreateGroups,SPBasePermissions.CreateGroups},
                {Microsoft.SharePoint.Client.PermissionKind.CreateSSCSite,SPBasePermissions.CreateSSCSite},
                {Microsoft.SharePoint.Client.PermissionKind.DeleteListItems,SPBasePermissions.DeleteListItems},
                {Microsoft.SharePoint.Client.PermissionKind.DeleteVersions,SPBasePermissions.DeleteVersions},
                {Microsoft.SharePoint.Client.PermissionKind.EditListItems,SPBasePermissions.EditListItems},
                {Microsoft.SharePoint.Client.PermissionKind.EditMyUserInfo,SPBasePermissions.EditMyUserInfo},
                {Microsoft.SharePoint.Client.PermissionKind.EnumeratePermissions,SPBasePermissions.EnumeratePermissions},
                {Microsoft.SharePoint.Client.PermissionKind.ManageAlerts,SPBasePermissions.ManageAlerts},
                {Microsoft.SharePoint.Client.PermissionKind.ManageLists,SPBasePermissions.ManageLists},
                {Microsoft.SharePoint.Client.PermissionKind.ManagePermissions,SPBasePermissions.ManagePermissions},
                {Microsoft.SharePoint.Client.PermissionKind.ManagePersonalViews,SPBasePermissions.ManagePersonalViews},
                {Microsoft.SharePoint.Client.PermissionKind.ManageSubwebs,SPBasePermissions.ManageSubwebs},
                {Microsoft.SharePoint.Client.PermissionKind.ManageWeb,SPBasePermissions.ManageWeb},
                {Microsoft.SharePoint.Client.PermissionKind.Open,SPBasePermissions.Open},
                {Microsoft.SharePoint.Client.PermissionKind.OpenItems,SPBasePermissions.OpenItems},
                {Microsoft.SharePoint.Client.PermissionKind.UpdatePersonalWebParts,SPBasePermissions.UpdatePersonalWebParts},
                {Microsoft.SharePoint.Client.PermissionKind.UseClientIntegration,SPBasePermissions.UseClientIntegration},
                {Microsoft.SharePoint.Client.PermissionKind.UseRemoteAPIs,SPBasePermissions.UseRemoteAPIs},
                {Microsoft.SharePoint.Client.PermissionKind.ViewFormPages,SPBasePermissions.ViewFormPages},
                {Microsoft.SharePoint.Client.PermissionKind.ViewListItems,SPBasePermissions.ViewListItems},
                {Microsoft.SharePoint.Client.PermissionKind.ViewPages,SPBasePermissions.ViewPages},
                {Microsoft.SharePoint.Client.PermissionKind.ViewUsageData,SPBasePermissions.ViewUsageData},
                {Microsoft.SharePoint.Client.PermissionKind.ViewVersions,SPBasePermissions.ViewVersions},
            };

        #endregion

        #region Public Methods

        /// <summary>
        /// Joins the two 32-bit halves with high in the upper word; for example, high 0x1 and low
        /// 0x2 give 0x0000000100000002, which is then mapped.
        /// </summary>
        public static SPBasePermissions GetPermissionsFromMask(uint high, uint low)
        {
            return (SPBasePermissions) GetPermissionsFromMask(((ulong) high << 32) | low);
        }

        /// <summary>
        /// Walks every table entry, tests that kind's bit in val and ORs in the matching flag, then
        /// returns the flags as a raw number. Example: a kind whose value is 3 is tested at bit 2
        /// (mask 0x4), so val 0x4 sets only that kind's flag.
        /// </summary>
        public static ulong GetPermissionsFromMask(ulong val)
        {
            var permissions = default(SPBasePermissions);
            foreach (var item in s_permissionMappings)
            {
                var spKey = item.Key;
                var securityKey = item.Value;
                // The shift count is the kind's value minus one, so enum value N selects bit N-1.
                var longVal = ((ulong) 1) << ((int) spKey - 1);
                // longVal has exactly one bit set, so this is a plain single-bit test.
                if ((val & (longVal)) == longVal)
                    permissions |= securityKey;
            }

            return (ulong) permissions;
        }

        public static string ResolvePathToRoot(string path)
        {
            var uri = new Uri(path);
            return uri.GetLeftPart(UriPartial.Authority);
        }

        internal static Uri GetParent(Uri path)
        {
            var builder = new UriBuilder(path);
            builder.Path = String.Concat(path.Segments.Take(path.Segments.Length - 1)).TrimEnd('/');
            return builder.Uri;
        }

        /// <summary>
        /// Parses with the current culture's number format; with '.' as the decimal separator,
        /// "16.0" gives 16 and "15" gives 15. Null input throws at IndexOf, and text that is not a
        /// number throws FormatException.
        /// </summary>
        public static double ConvertVersion(string version)
        {
            // This branch rebuilds the string from the parts before and after the first separator,
            // joined again by that separator, and then parses it.
            if (version.IndexOf(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) != -1)
                return
                    Double.Parse(
                        version.Substring(0,
                            version.IndexOf(
                                NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)) +
                        NumberFormatInfo.CurrentInfo.NumberDecimalSeparator +
                        version.Substring(
                            version.IndexOf(
                                NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) + 1),
                        NumberFormatInfo.CurrentInfo);
            else
                return Double.Parse(version, NumberFormatInfo.CurrentInfo);
        }

        /// <summary>
        /// Copies from the source's current position in 4096-byte chunks until Read returns 0.
        /// Neither stream is flushed, rewound or closed.
        /// </summary>
        public static void CopyStream(Stream source, Stream target)
        {
            var ba = new byte[4096];
            int cnt;

            while ((cnt = source.Read(ba, 0, 4096)) > 0)
                target.Write(ba, 0, cnt);
        }

        /// <summary>
        /// Reduces the URL to its server URL and looks that up in the current server collection.
        /// Any exception from either step is traced and returns null.
        /// </summary>
        public static Server GetServerFromUrl(string url)
        {
            try
            {
                var serverUrl = UrlUtility.GetServerUrlFromUrl(url);
                return ServerCollection.Current[serverUrl];
            }
            catch (Exception e)
            {
                Trace.WriteError($"Failed to get server object from url '{url}': {e}");
                return null;
            }
        }

        /// <summary>
        /// Treats the path as lite unless shown otherwise: paths that Is365 accepts, an empty
        /// server URL, an unknown server, a server without an IsLite value and any exception all
        /// return true. Only a known server with IsLite set returns its own value.
        /// </summary>
        public static bool IsLiteServer(string path)
        {
            try
            {
                if (DMFUtilities.ServerUtils.Is365(path))
                    return true;

                var serverUrl = UrlUtility.GetServerUrlFromUrl(path);
                if (!string.IsNullOrEmpty(serverUrl))
                {
                    var server = ServerUtils.GetServer(serverUrl);
                    if (server != null && server.IsLite.HasValue)
                        return Convert.ToBoolean(server.IsLite.Value);
                }
                return true;
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// Returns false unless shown otherwise: Is365 paths, an empty server URL, an unknown
        /// server and any exception all give false. Otherwise the collection's build type for that
        /// server must be SPO2019.
        /// </summary>
        public static bool IsSharePoint2019Server(string path)
        {
            try
            {
                if (DMFUtilities.ServerUtils.Is365(path))
                {
                    return false;
                }

                var serverUrl = UrlUtility.GetServerUrlFromUrl(path);
                if (string.IsNullOrEmpty(serverUrl) || ServerUtils.GetServer(serverUrl) is null)
                {
                    return false;
                }

                return ServerCollection.GetServerBuildType(serverUrl) is ServerBuildType.SPO2019;
            }
            catch
            {
                return false;
            }
        }

        public static bool Is365Server(string url)
        {
            return DMFUtilities.ServerUtils.Is365(url);
        }

        public static string GetServerURLFromPath(string path)
        {
            return UrlUtility.GetServerUrlFromUrl(path);
        }

        /// <summary>
        /// Encodes the string as UTF-8 and gzips it. The gzip stream must be disposed before
        /// ToArray so that its final block and footer reach memory, because reading any earlier
        /// would yield a truncated archive.
        /// </summary>
        public static byte[] CompressString(string s)
        {
            byte[] data = Encoding.UTF8.GetBytes(s);
            using (MemoryStream memory = new MemoryStream())
            {
                using (GZipStream gzip = new GZipStream(memory, CompressionMode.Compress))
                {
                    gzip.Write(data, 0, data.Length);
                }

                return memory.ToArray();
            }
        }

        /// <summary>
        /// Reverses the gzip step but returns raw bytes, so the caller picks the text encoding.
        /// Null input or data that is not valid gzip gives null instead of an exception, and an
        /// empty array gives an empty result.
        /// </summary>
        public static byte[] DecompressString(byte[] data)
        {
            try
            {
                // The bytes are copied into a fresh stream and rewound so that the gzip reader
                // starts at the first byte.
                MemoryStream input = new MemoryStream();
                input.Write(data, 0, data.Length);
                input.Position = 0;
                GZipStream gzip = new GZipStream(input, CompressionMode.Decompress);
                byte[] decompressedBytes = ExtractBytesFromStream(gzip, data.Length);
                return decompressedBytes;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Reads to the end of the stream. On each pass it grows the buffer to traveled + dataBlock
        /// + 1, asks for up to dataBlock bytes at offset traveled, and finally trims the buffer to
        /// the bytes read. Example: with dataBlock 10, 25 decompressed bytes could arrive as reads
        /// of 10, 10 and 5, then 0, ending with a 25-byte array. A dataBlock of 0 stops at once
        /// with an empty array, and any read error gives null.
        /// </summary>
        private static byte[] ExtractBytesFromStream(Stream stream, int dataBlock)
        {
            byte[] data = null;
            int traveled = 0;

            try
            {
                while (true)
                {
                    // Array.Resize on a null array allocates a new one, so the first pass needs no
                    // separate allocation.
                    Array.Resize(ref data, traveled + dataBlock + 1);
                    int read = stream.Read(data, traveled, dataBlock);
                    if (read == 0)
                        break;
                    traveled += read;
                }
                Array.Resize(ref data, traveled);

                return data;
            }
            catch (Exception)
            {
                return null;
            }

        }

        /// <summary>
        /// Encodes the input as UTF-16 little-endian (GetBytes writes no byte order mark), then
        /// gzips it. The compressor is created with leaveOpen set to true, so closing it writes the
        /// gzip footer into ms while ms stays readable for the copy that follows.
        /// </summary>
        public static byte[] CompressUnicodeString(string sInput)
        {
            UnicodeEncoding _unicodeEncoding = new UnicodeEncoding();
            byte[] inputBytes = _unicodeEncoding.GetBytes(sInput);
            var ms = new MemoryStream();
            GZipStream cStream = new GZipStream(ms, CompressionMode.Compress, true);
            cStream.Write(inputBytes, 0, inputBytes.Length);
            cStream.Close();
            ms.Position = 0;
            byte[] ret = new byte[ms.Length];
            // A single Read is enough here because a MemoryStream returns every requested byte
            // that it holds.
            ms.Read(ret, 0, Convert.ToInt32(ms.Length));
            return ret;
        }

        public static string GetUrl(string path)
        {
            var formUrlPart = path.LastIndexOf("/forms", StringComparison.OrdinalIgnoreCase);
            if (formUrlPart == -1)
                return path;

            return path.Substring(0, formUrlPart);
        }

        #endregion
    }
}
