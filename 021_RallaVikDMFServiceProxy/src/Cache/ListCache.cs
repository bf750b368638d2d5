/*
 * Caches parsed SharePoint list definitions per list title and service path. On a miss it loads
 * them through the lists service and, if that throws, through a DMF call that returns
 * gzip-compressed UTF-16 XML. GetList turns a null load into a CacheException after removing the
 * key. GetListFromService wraps the XML node it obtained in a list object whose URL is the longer
 * of the two paths. The byte helpers read the whole decompressed stream into one array before
 * decoding.
 */
using System;
using System.Xml;
using System.Runtime.Caching;
using System.Text;

using RallaVik.SharePoint.Types;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Cache;
using System.IO;
using System.IO.Compression;

namespace RallaVik.DMF.ServiceProxy.Cache
{
	public class ListCache : CacheBase
	{
        #region Construction

        public ListCache()
        {
        }

        #endregion

        /// <summary>
        /// No policy is set against the cached item in AddOrGetExisting method
        /// </summary>
        protected override CacheItemPolicy GetDefaultCacheItemPolicy()
        {
            return new CacheItemPolicy() { SlidingExpiration = TimeSpan.FromMinutes(5) };
        }

        public ImvSpList GetList(string listTitle, string servicePath, Server server,string listPath)
        {
            string cacheKey = GetCacheKey(listTitle, servicePath);
			ImvSpList list =
                this.AddOrGetExisting<ImvSpList>(
                    cacheKey,
                    () => GetListFromService(listTitle, servicePath, server, listPath),
                    null
                );

            // The key is removed before throwing, so a later call with the same title and path
            // runs the loader again.
            if (list == null)
            {
                Remove(cacheKey);

                throw new CacheException( "Failed to get list '" + listTitle + "' from " + servicePath);
            }
            return list;
        }

        static private string GetCacheKey(string listTitle, string servicePath)
        {
            return listTitle + "|" + servicePath;
        }

        /// <summary>
        /// Retrieves ImvSpList from a Service
        /// </summary>
        /// <param name="listPath">The path to retrieve the list from if servicePath fails</param>
        static private ImvSpList GetListFromService(string listTitle, string servicePath, Server server,string listPath)
        {
            XmlNode listNode = null;

            try
            {
                ListsServiceClient client = new ListsServiceClient(servicePath, server);

                listNode = client.GetList(listTitle);

            }
            catch
            {
                // Any exception from the lists service sends control here. A failure in this block
                // is only traced, which leaves listNode null.
                try
                {
                    // for backward compatibility
                    DMFServiceClient client = new DMFServiceClient(servicePath, server);

                    // The last two arguments are empty strings. An exception from decompression,
                    // parsing or the call itself ends in the trace below.
                    string listXmlString = DecompressUnicode(client.GetListCompressedFromLocation(listPath, "", ""));
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(listXmlString);
                    // The first child node of the parsed document is used as the list element.
                    listNode = doc.ChildNodes[0];

                }
                catch (Exception e)
                {
                    Tracing.WriteError("Could not get list compressed by location. listPath = " + listPath +
                        ", servicePath = " + servicePath + " Exception = " + e?.ToString());
                }
            }
            
            if (listNode != null)
			{
				string listUrl = servicePath?.Length > listPath?.Length ? servicePath : listPath;
				ImvSpList list = new miveRenList(listNode, listUrl);
				list.ListUrl = listUrl;
				return list;
			}

			return null;
        }

        /// <summary>
        /// Reads the stream to its end in chunks of dataBlock bytes, growing the buffer before each
        /// read and trimming it to the bytes actually read at the end. Any read error yields null.
        /// </summary>
        private static byte[] ExtractBytesFromStream(Stream stream, int dataBlock)
        {
            byte[] returnBytes = null;
            int offset = 0;
            try
            {
                while (true)
                {
                    // The buffer keeps at least dataBlock free bytes past offset, so Read cannot
                    // overrun it. Example: with dataBlock 100, a first read returning 100 grows
                    // the buffer to 201 for the second read.
                    Array.Resize(ref returnBytes, offset + dataBlock + 1);
                    int bytesread = stream.Read(returnBytes, offset, dataBlock);
                    if (bytesread == 0) break;
                    offset += bytesread;
                }
                // Drops the unused tail, so 230 bytes read leaves an array of exactly 230.
                Array.Resize(ref returnBytes, offset);
                return returnBytes;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Gunzips the data and decodes it as UTF-16 little-endian, the UnicodeEncoding default. It
        /// returns null on any error, including null input or a null byte array from the helper.
        /// </summary>
        private static string DecompressUnicode(byte[] data)
        {
            try
            {
                UnicodeEncoding encoding = new UnicodeEncoding();

                using (MemoryStream ms = new MemoryStream(data))
                {
                    GZipStream decompressedStream = new GZipStream(ms, CompressionMode.Decompress);
                    byte[] bytes = null;
                    // The compressed length serves only as the chunk size; the loop keeps reading
                    // until the decompressed stream is exhausted.
                    bytes = ExtractBytesFromStream(decompressedStream, data.Length);
                    ms.Close();
                    return encoding.GetString(bytes);
                }
            }
            catch
            {
                return null;
            }

        }
	}
}
