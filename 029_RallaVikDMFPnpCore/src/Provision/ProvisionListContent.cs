/*
 * Uploads content into a list library and creates list items for a package. Execute is the entry
 * point. For content components, it resolves the local folders and then runs AddLibraryContents
 * through the retry helper; any failure reaches the caller as a ProvisioningException.
 * AddLibraryContents builds one SiteListContents per component and collects the zipped payload
 * files they name, keeping one per file. It unzips those files under a timestamped folder, merges
 * the unzipped files into the XML content, optionally appends a document set, and uploads each
 * content through CsomHelper. The working folder is deleted only after every upload succeeds.
 */
using RallaVik.DMF.PnpCore.Domain.Progress;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.IO;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Components;

namespace RallaVik.DMF.PnpCore.Provision
{
	internal static class ProvisionListContent
	{
		/// <summary>
		/// Content is uploaded before list items are created. Each block advances progress by its
		/// component count, and only when that component type is present.
		/// </summary>
		internal static void Execute(PackageProcessor packageProcessor, PackageContext context)
		{
			if (context.ContainsSiteListContentsComponents())
			{
				packageProcessor.UpdateUIMessage("Adding Content to Library", ProgressType.UpdateMessage);
				AddContentsToLibraryWithRetry(packageProcessor, context);
				packageProcessor.IncrementUIProgress(context.SiteListContentsComponentList.Count, ProgressType.LogIncrement);
			}

			if (context.ContainsSiteListItemsComponent())
			{
				packageProcessor.UpdateUIMessage("Creating List Item", ProgressType.UpdateMessage);
				packageProcessor.CsomHelper.CreateSiteListItem(context.GetSiteListParentUrl(), context.GetGenericSiteListForChildComponent(), context.Get_SiteListItems_Component());
				packageProcessor.IncrementUIProgress(context.SiteListItemsComponentList.Count, ProgressType.LogIncrement);
			}
		}

		/// <summary>
		/// Any exception is rewrapped with a 'Provisioning halted' prefix, including one raised
		/// while resolving the configuration folder. Callers therefore see a single
		/// ProvisioningException type.
		/// </summary>
		private static void AddContentsToLibraryWithRetry(PackageProcessor packageProcessor, PackageContext packageContext)
		{
			LibraryContentLocalDirectories librayContentLocalDirectories;

			try
			{
				var configurationFileDirectory = GetConfigurationFileDirectory(packageProcessor, packageContext);

				librayContentLocalDirectories = new LibraryContentLocalDirectories
				{
					PayloadSourceFolder = packageProcessor.PayloadSourceDirectory,
					ConfigurationSourceFolder = configurationFileDirectory,
					PayloadDestinationRootDirectory = packageProcessor.PayloadDestinationRootDirectory
				};

				// Each call of AddLibraryContents derives its own timestamped working folder. This
				// matters when the retry helper calls it again after a failure.
				RetryHelper.Execute(() =>
				{
					AddLibraryContents(packageContext, librayContentLocalDirectories, packageProcessor.CsomHelper);
				}, 5, true);
			}
			catch (Exception ex)
			{
				throw new ProvisioningException("Provisioning halted. Failed to add contents to library. " + ex.Message, ex);
			}
		}

		/// <summary>
		/// This method has a side effect. When a configuration zip is present and a
		/// Configuration-type component exists, that component's PayloadFile is overwritten with
		/// the zip's file name, and the directory holding the zip is returned. Only the first
		/// Configuration component is changed. In every other case, the processor's
		/// ConfigurationSourceDirectory is returned.
		/// </summary>
		private static string GetConfigurationFileDirectory(PackageProcessor packageProcessor, PackageContext packageContext)
		{
			if (packageContext.ContainsConfigurationFileZip())
			{
				var siteListContentsComponentForConfigurationFile = packageContext.GetSiteListContentsComponents().FirstOrDefault(c => c.PayloadType == PayloadType.Configuration);

				if (siteListContentsComponentForConfigurationFile != null)
				{
					var configurationZipFileSource = packageContext.GetConfigurationZipFile();
					siteListContentsComponentForConfigurationFile.PayloadFile = configurationZipFileSource.FileNameAndExtension;

					var configurationZipFileDestination = new FileInfo(configurationZipFileSource.FilePath);
					return configurationZipFileDestination.DirectoryName;
				}
			}

			return packageProcessor.ConfigurationSourceDirectory;
		}

		/// <summary>
		/// Can be called directly with prepared folders. The context must hold a site list and its
		/// contents components.
		/// </summary>
		internal static void AddLibraryContents(PackageContext packageContext, LibraryContentLocalDirectories libraryContentLocalDirectories, CsomHelper csomHelper)
		{
			var siteUrl = packageContext.GetSiteListParentUrl();
			var siteList = packageContext.GetGenericSiteListForChildComponent();
			var siteListContentsComponents = packageContext.GetSiteListContentsComponents();

			// NOTE. MIVEREN-816. Add a guard to not allow more than one injectDocumentSet component.
			var siteListContentsComponentsReg = siteListContentsComponents.Where(c => !c.InjectDocumentSet).ToList();
			var siteListContentsComponentsInject = siteListContentsComponents.Where(c => c.InjectDocumentSet);

			// This check runs before the try block, so it surfaces as an ArgumentException rather
			// than this method's ProvisioningException. Zero inject components is allowed and
			// simply skips the inject step.
			if (siteListContentsComponentsInject.Count() > 1)
			{
				throw new ArgumentException("Encountered more than one inject document set component.");
			}

			var siteListContentsComponentInject = siteListContentsComponentsInject.FirstOrDefault();

			// BuiltIn components get key 1 and every other payload type gets key 2. LINQ ordering
			// is stable, so [Custom A, BuiltIn B, Custom C] becomes [B, A, C].
			var siteListContentsComponentsSorted =
				(from component in siteListContentsComponentsReg
				 orderby component.PayloadType == PayloadType.BuiltIn ? 1 : 2
				 ascending
				 select component).ToList();

			/*
			 * MIVEREN-816. Need to order the components so that the 'BuiltInContent_x' files come first and then the 'CustomContent_x' files.
			 * This is because if a BuiltInContent files are referenced in a custom content file then the SharePoint uploader will fail when merging the XML files - I think it looks for the
			 * 'CustomContent_x' version which by then no longer exists. 
			 */


			/*
			 * Design.
			 * [1] Add content xml files
			 * [2] For each payload file definition
			 * [2.1] Get content xml
			 * [2.2] Unzip payload file definition to local 'LibraryContentLocalDirectories.PayloadSourceFolder'
			 * [2.3] Merge xml content file with local payload file to local 'LibraryContentLocalDirectories.PayloadDestinationRootDirectory' path
			 */

			var globalContentID = string.Format("MIVEREN_{0:yyyyMMdd_HHmmss}", DateTime.Now);
			// Timestamp to the second, for example MIVEREN_20240131_142501, so attempts a second or
			// more apart unzip into separate folders.
			var payloadDestinationParentFolder =
				Path.Combine(libraryContentLocalDirectories.PayloadDestinationRootDirectory,
					globalContentID);

			try
			{
				// [1] Add content xml files
				var contents = new List<SiteListContents>();
				// Contents follow the sorted component order, and the uploads below keep this same
				// order.
				AddXmlContent(globalContentID, contents, siteListContentsComponentsSorted);

				// [2] For each payload file definition
				List<PayloadDefinition> payloadFileDefinitions;
				GetPayloadDefinitions(contents, out payloadFileDefinitions);

				Dictionary<string, Payload> payloadFilesHash;
				// Payloads are keyed by SourceFileName_HashCode, and the first definition wins. A
				// zip named by several contents is therefore unzipped once and shared at merge
				// time.
				GetPayloadFileHash(payloadFileDefinitions, libraryContentLocalDirectories, payloadDestinationParentFolder, out payloadFilesHash);

				UnzipPayloadFiles(payloadFilesHash);

				MergePayloadFolderContent(contents, payloadFilesHash);

				// The document set is injected only after the merge, so it never passes through
				// MergePayloadContent. It is appended last, which also makes it the last content
				// uploaded.
				if (siteListContentsComponentInject != null)
				{
					InjectDocumentSetIntoContents(globalContentID, contents, siteListContentsComponentInject, packageContext);
				}

				foreach (var content in contents)
				{
					csomHelper.AddContentToLibrary(siteUrl, siteList, content, packageContext);
				}

				// [3] Cleanup
				try
				{
					// Reached only when every upload succeeded. If any earlier step throws, the
					// timestamped folder is left on disk.
					var fi = new DirectoryInfo(payloadDestinationParentFolder);

					if (Directory.Exists(fi.FullName))
					{
						fi.Delete(true);
					}
				}
				catch (Exception)
				{
					// If an exception occurs then assume that it is not a directory and ignore.
					// Ignore the exception as the process was a success and we do not need to fail if this clean up process fails.
				}
			}
			catch (Exception ex)
			{
				throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "', GenericSiteList='" + siteList.Title + "', siteListContentsComponents) failed. " + ex.Message, ex);
			}
		}

		private static void AddXmlContent(string globalContentID, List<SiteListContents> contents, List<ComponentSiteListContents> siteListContentsComponentsSorted)
		{
			// [1] Add content xml files
			foreach (var siteListContentsComponent in siteListContentsComponentsSorted)
			{
				try
				{
					var content = siteListContentsComponent.Get_Content(globalContentID);
					contents.Add(content);
				}
				catch (Exception ex)
				{
					throw new ArgumentException("Failed to get the content of SiteListContents component with '" + siteListContentsComponent.Key + "' key. " + ex.Message, ex);
				}
			}
		}

		private static void GetPayloadDefinitions(List<SiteListContents> contents, out List<PayloadDefinition> payloadFileDefinitions)
		{
			payloadFileDefinitions = new List<PayloadDefinition>();

			foreach (var content in contents)
			{
				payloadFileDefinitions.AddRange(content.GetPayloadFileDefinitions());
			}
		}

		/// <summary>
		/// BuiltIn definitions read from PayloadSourceFolder and all other types from
		/// ConfigurationSourceFolder. Every payload unzips beneath the same timestamped parent
		/// folder.
		/// </summary>
		private static void GetPayloadFileHash(List<PayloadDefinition> payloadFileDefinitions, LibraryContentLocalDirectories libraryContentLocalDirectories, string payloadDestinationParentFolder, out Dictionary<string, Payload> payloadFilesHash)
		{
			payloadFilesHash = new Dictionary<string, Payload>();

			foreach (var payloadFileDefinition in payloadFileDefinitions)
			{
				var payloadFile = new Payload(payloadFileDefinition.Filename,
					payloadFileDefinition.PayloadType == PayloadType.BuiltIn
						? libraryContentLocalDirectories.PayloadSourceFolder
						: libraryContentLocalDirectories.ConfigurationSourceFolder,
					payloadDestinationParentFolder);

				if (!payloadFilesHash.ContainsKey(payloadFile.SourceFileName_HashCode))
				{
					payloadFilesHash.Add(payloadFile.SourceFileName_HashCode, payloadFile);
				}
			}
		}

		private static void UnzipPayloadFiles(Dictionary<string, Payload> payloadFilesHash)
		{
			foreach (var payloadFile in payloadFilesHash.Values)
			{
				try
				{
					// A missing zip raises an ArgumentException, which is immediately rewrapped
					// below as an IOException. The first failing file stops the remaining unzips.
					if (!File.Exists(payloadFile.SourceFilePath))
					{
						throw new ArgumentException("The payload file '" + payloadFile.SourceFilePath + "' does not exist.");
					}

					IOHelper.UnzipFile(payloadFile.SourceFilePath, payloadFile.DestinationFolderPath);
				}
				catch (Exception ex)
				{
					throw new IOException("Failed to unzip payload file '" + payloadFile.SourceFilePath + "' to destination '" + payloadFile.DestinationFolderPath + "'. " + ex.Message, ex);
				}
			}
		}

		/// <summary>
		/// Every content receives the full dictionary, not only its own payloads. The first failure
		/// aborts the loop as an IOException.
		/// </summary>
		private static void MergePayloadFolderContent(List<SiteListContents> contents, Dictionary<string, Payload> payloadFilesHash)
		{
			foreach (var content in contents)
			{
				try
				{
					content.MergePayloadContent(payloadFilesHash);
				}
				catch (Exception ex)
				{
					throw new IOException("Failed to merge unzipped payload content with XML content. " + ex.Message, ex);
				}
			}
		}
		
		/// <summary>
		/// Requires the context to carry a document set; otherwise an ArgumentException is thrown.
		/// The set is built from its name, parent content type id and column values. It is filled
		/// with folders from the inject component first, then from each listed child component.
		/// Finally it is wrapped in a new 'Root' BuiltIn SiteListContents, keyed by the set's name,
		/// and appended to contents.
		/// </summary>
		private static void InjectDocumentSetIntoContents(string globalContentID, List<SiteListContents> contents, ComponentSiteListContents injectDocumentSetComponent, PackageContext packageContext)
		{
			RallaVik.Solutions.Provisioning.Shared.Domain.SP.SpDocumentSet documentSetParameter;
			if (!packageContext.TryGetDocumentSet(out documentSetParameter))
			{
				throw new ArgumentException("The package context parameter does not contain a document set.");
			}

			var siteListItemColumns = new List<SiteListItemColumn>();
			if (documentSetParameter.ColumnValues.Length > 0)
			{
				foreach (var columnValue in documentSetParameter.ColumnValues)
				{
					siteListItemColumns.Add(new SiteListItemColumn
					{
						Name = columnValue.Name,
						Value = columnValue.Value
					});
				}
			}

			var documentSet = new SiteListContentDocumentSet(documentSetParameter.Name, documentSetParameter.ParentContentTypeId, null, siteListItemColumns);
			AddComponentContentsToDocumentSet(globalContentID, documentSet, injectDocumentSetComponent);

			// A null or empty Components list skips the child component lookup.
			if (documentSetParameter.Components?.Any() == true)
			{
				AddChildComponentsToDocumentSet(globalContentID, documentSet, documentSetParameter, packageContext);
			}

			var siteListContents = new SiteListContents(globalContentID, "Root", PayloadType.BuiltIn, null);
			siteListContents.DocumentSets.Add(documentSetParameter.Name, documentSet);
			contents.Add(siteListContents);
		}

		private static void AddChildComponentsToDocumentSet(string globalContentID, SiteListContentDocumentSet documentSet, RallaVik.Solutions.Provisioning.Shared.Domain.SP.SpDocumentSet documentSetParameter, PackageContext packageContext)
		{
			foreach (var component in documentSetParameter.Components)
			{
				var siteListContentComponent = packageContext.GetDocumentSetChildComponent(component.Key);
				AddComponentContentsToDocumentSet(globalContentID, documentSet, siteListContentComponent);
			}
		}

		/// <summary>
		/// Folder keys already present are kept. The inject component's folders therefore win over
		/// a child component folder with the same key, and earlier children win over later ones.
		/// </summary>
		private static void AddComponentContentsToDocumentSet(string globalContentID, SiteListContentDocumentSet documentSet, ComponentSiteListContents component)
		{
			var componentSiteListContents = component.Get_Content(globalContentID);
			foreach (var componentFolder in componentSiteListContents.Folders)
			{
				if (!documentSet.Folders.ContainsKey(componentFolder.Key))
				{
					documentSet.Folders.Add(componentFolder.Key, componentFolder.Value);
				}
			}
		}
	}
}
