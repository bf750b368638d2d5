/*
 * Fills a SharePoint library from site list content components. It gathers each component's
 * content tree, then collects every payload definition those trees name. Each distinct payload zip
 * is unzipped into one timestamped folder, and the unzipped files and folders are merged into the
 * trees. An optional document set is appended as its own content entry, and every entry is
 * uploaded through CsomHelper in order. The unzip folder is then deleted. Each step wraps its
 * errors with context, and the whole method wraps them again with the site and list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.MV;

namespace RallaVik.DMF.PnpCore.Helpers
{
    internal static class SharePointLibraryHelper
    {
        internal static void Add_Library_Contents(string siteUrl, GenericSiteList siteList,
            Solutions.Provisioning.Shared.Domain.SP.SpDocumentSet documentSet,
            List<ComponentSiteListContents> siteListContents_components,
            string payload_SourceFolder, string configuration_SourceFolder,
            string payloadDestinationRootDirectory, CsomHelper csomHelper, PackageContext packageContext)
        {
            // Built-in components sort before the rest, and OrderBy is stable, so each group keeps
            // its given order. This also fixes the order of the content list, and so of the
            // uploads.
            var orderedSiteContent_Components = siteListContents_components.OrderBy(component =>
                    (component.PayloadType == PayloadType.BuiltIn) ? 1 : 2)
                .ToList();

            //
            //
            // Combine the site list contents from the config file(s) and the additional documentSets
            // entry(s).
            //
            //
            //
            string unzipFolder_Suffix = $"MIVEREN_{DateTime.Now:yyyyMMdd_HHmmss}";

            // All payloads unzip under one timestamped folder below the destination root; the same
            // suffix is passed to each component's Get_Content.
            string payload_DestinationFolder = Path.Combine(payloadDestinationRootDirectory, unzipFolder_Suffix);

            try
            {
                //
                //
                // Compile all the site list contents into one list
                //
                //
                List<SiteListContents> siteListContents_List = new List<SiteListContents>();

                // A failure in any component stops the whole run, with that component's key added
                // to the message.
                foreach (ComponentSiteListContents siteListContents_Component in orderedSiteContent_Components)
                {
                    try
                    {
                        SiteListContents siteListContents =
                            siteListContents_Component.Get_Content(unzipFolder_Suffix);
                        siteListContents_List.Add(siteListContents);
                    }
                    catch (Exception exception)
                    {
                        throw new ApplicationException(
                            "Failed to get the content of SiteListContents component with '" +
                            siteListContents_Component.Key + "' key. " + exception.Message);
                    }
                }

                //
                //
                // Aggregate all the payload defintions 
                //
                //
                List<PayloadDefinition> payload_Definitions_List = new List<PayloadDefinition>();

                foreach (SiteListContents siteListContents in siteListContents_List)
                {
                    payload_Definitions_List.AddRange(siteListContents.Get_PayloadFileDefinitions());
                }

                //
                //
                // Unzip each payload and merge the contents with the xml content 
                //
                //
                Dictionary<string, Payload> payloads_Hash = new Dictionary<string, Payload>();

                foreach (PayloadDefinition payloadDefinition in payload_Definitions_List)
                {
                    // Built-in payloads are read from payload_SourceFolder, all others from
                    // configuration_SourceFolder.
                    Payload payload = new Payload(payloadDefinition.Filename,
                        (payloadDefinition.PayloadType == PayloadType.BuiltIn)
                            ? payload_SourceFolder
                            : configuration_SourceFolder, payload_DestinationFolder);
                    // Payloads are keyed by their source file name hash code. A file named by
                    // several definitions is therefore unzipped once, and the first definition
                    // decides its source folder.
                    if (payloads_Hash.ContainsKey(payload.SourceFileName_HashCode) == false)
                    {
                        payloads_Hash.Add(payload.SourceFileName_HashCode, payload);
                    }
                }

                foreach (Payload payload in payloads_Hash.Values)
                {
                    try
                    {
                        // A missing file is reported before unzipping, then caught and wrapped
                        // with the source and destination paths like any unzip error.
                        if (File.Exists(payload.SourceFilePath) == false)
                        {
                            throw new ApplicationException("The payload file '" + payload.SourceFilePath +
                                                           "' does not exist.");
                        }

                        IOHelper.UnzipFile(payload.SourceFilePath, payload.DestinationFolderPath);
                    }
                    catch (Exception exception)
                    {
                        throw new ApplicationException("Failed to unzip payload file '" + payload.SourceFilePath +
                                                       "' to destination '" + payload.DestinationFolderPath + "'. " +
                                                       exception.Message);
                    }
                }

                // Merging must follow unzipping, because each item reads files and folders from
                // its payload's destination directory.
                foreach (SiteListContents siteListContents in siteListContents_List)
                {
                    try
                    {
                        siteListContents.Merge_Payload_Content(payloads_Hash);
                    }
                    catch (Exception exception)
                    {
                        throw new ApplicationException(
                            "Failed to merge unzipped payload content with XML content. " + exception.Message);
                    }
                }

                // A document set from the caller becomes an extra content entry. It is added after
                // the merge, so it holds no payload files, only the set's name, parent content
                // type and column values.
                if (documentSet != null)
                {
                    List<SiteListItem_Column> siteListItem_Columns_List = new List<SiteListItem_Column>();

                    // Each column value is copied by name and value; an empty array gives an empty
                    // column list.
                    if (documentSet.ColumnValues.Length > 0)
                    {
                        foreach (Solutions.Provisioning.Interfaces.IDocumentSet_ColumnValue columnValue in documentSet
                            .ColumnValues)
                        {
                            siteListItem_Columns_List.Add(new SiteListItem_Column()
                            {
                                Name = columnValue.Name,
                                Value = columnValue.Value
                            });
                        }
                    }

                    SiteListContents siteListContents_DocumentSet =
                        new SiteListContents(unzipFolder_Suffix, "Root", PayloadType.BuiltIn, null);

                    siteListContents_DocumentSet.DocumentSets.Add(documentSet.Name,
                        new SiteListContent_DocumentSet(documentSet.Name, documentSet.ParentContentTypeId, null,
                            siteListItem_Columns_List));

                    siteListContents_List.Add(siteListContents_DocumentSet);
                }

                // Uploads run in list order: built-in components, then the others, then the
                // document set entry.
                foreach (SiteListContents siteListContents in siteListContents_List)
                {
                    csomHelper.Add_Content_To_Library(siteUrl, siteList, siteListContents, packageContext);
                }

                //
                //
                // Delete the unzipped payload  contents
                //
                //
                try
                {
                    // Cleanup runs only after every upload returns; an earlier exception jumps to
                    // the outer catch and leaves the unzipped folder in place. Deletion errors are
                    // swallowed so they cannot fail a finished run.
                    DirectoryInfo directoryInfo = new DirectoryInfo(payload_DestinationFolder);

                    if (Directory.Exists(directoryInfo.FullName))
                    {
                        directoryInfo.Delete(true);
                    }
                }
                catch (Exception)
                {
                    // Intentionally do nothing
                }
            }
            catch (Exception exception)
            {
                // Every failure above, already wrapped by its own step, is wrapped once more with
                // the site URL and list title.
                throw new ApplicationException("SharePointLibraryHelper.Add_Library_Contents(siteUrl='" + siteUrl +
                                               "', GenericSiteList='" + siteList.Title +
                                               "', siteListContents_components) failed. " + exception.Message);
            }
        }
    }
}
