/*
 * Static wrappers over the UDN service proxy. GetInfo and GetVersion copy results out of the
 * RunOnChannel lambda into locals. GetDocumentID builds on GetInfo, reading a file's row and list
 * schema XML to find its document ID, and returns an empty string whenever that fails.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using RallaVik.DMF.ServiceTypes;


namespace RallaVik.DMF.ServiceProxy
{
    public class UdnServiceClient
    {
        public static XmlElement GetInfo(string url)
        {
            XmlElement info = null;
            // The lambda assigns to the captured local; it stays null if the proxy returns null.
            ServiceClient.UDNService.RunOnChannel(proxy => {
                info = proxy.GetInfo(url);
            });

            return info;
        }

        public static string GetVersion(string url)
        {
            string version = null;

            ServiceClient.UDNService.RunOnChannel(proxy => {
                version = proxy.GetVersion(url);
            });

            return version;
        }

        [Obsolete]
        public static void UpdateLocationForId(string id, string oldserverrealtiveurl, string newserverrelativeurl, string oldserverurl)
        {
            ServiceClient.UDNService.RunOnChannel(proxy => {
                proxy.UpdateLocationForId(id, oldserverrealtiveurl, newserverrelativeurl, oldserverurl);
            });
        }

        public static void EnsureLocationForDocumentId(string documentId, string oldFileUrl, string newFileUrl)
        {
            ServiceClient.UDNService.RunOnChannel(proxy => {
                proxy.EnsureLocationForDocumentId(documentId, oldFileUrl, newFileUrl);
            });
        }

        /// <summary>
        /// Returns the row's existing ows__dlc_DocId when it is set. Otherwise it reads the
        /// numbering column's display name from the scheme element, looks up that field's
        /// StaticName and reads the row attribute with that name prefixed by "ows_". For example, a
        /// display name "Doc Number" with StaticName "DocNumber" reads ows_DocNumber. A missing
        /// attribute yields an empty string.
        /// </summary>
        public static string GetDocumentID(string listurl, string fileurl)
        {
            string docId;

            try
            {
                var file = GetInfo(fileurl);

                if (file == null)
                {
                    throw new InvalidOperationException($"Unable to find file {fileurl}");
                }

                var nsmgr = new XmlNamespaceManager(file.OwnerDocument.NameTable);
                // Binds prefix z to "#RowsetSchema" so the "z:row" query below matches the row
                // element.
                nsmgr.AddNamespace("z", "#RowsetSchema");

                var fileElement = (XmlElement)file.SelectSingleNode("z:row", nsmgr);

                // if ID already exists on this item return that
                if (!string.IsNullOrEmpty(fileElement.GetAttribute("ows__dlc_DocId")))
                {
                    docId = fileElement.GetAttribute("ows__dlc_DocId");
                    return docId;
                }

                var list = (XmlElement)file.SelectSingleNode("List");

                // The "//" paths search the whole owner document, not only the List element.
                var numberingColumnName = list.SelectSingleNode("//scheme").Attributes["numberingcolumnname"].Value;

                var staticName = list.SelectSingleNode($"//Field[@DisplayName='{numberingColumnName}']").Attributes["StaticName"].Value;

                docId = fileElement.GetAttribute("ows_" + staticName);
            }
            catch
            {
                // Any error ends in an empty result: a null GetInfo result, a missing node or
                // attribute, or an XPath failure.
                docId = string.Empty;
            }

            return docId;
        }
    }
}
