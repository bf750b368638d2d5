using System;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.Response;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Domain;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Paths;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using DataType = RallaVik.Solutions.Provisioning.Shared.Domain.Data.DataType;

namespace RallaVik.Solutions.Provisioning
{
    /// <summary>
    /// The plug-in's way into the provisioning engine (029's PackageProcessor): menus by key from
    /// UI.xml (built-in merged with custom), filtered for a selected item, package options, exports.
    /// The engine is made for the DMF host on first use (built-in XML under Program Files\RallaVik\MIVEREN\XML,
    /// custom XML in the DMF store, sign-in through DMF); Initialise gives another.
    /// </summary>
    public static class BusinessProcessor
    {
        private static PackageProcessor s_processor;
        private static IClientContextFactory s_clientContextFactory;
        private static IHttpClientFactory s_httpClientFactory;

        /// <summary>
        /// The signed-in user of the last web application checked (PermissionChecker); part of the
        /// commands' cache keys.
        /// </summary>
        public static string LoginName { get; set; }

        public static void Initialise(PackageProcessor processor, IClientContextFactory clientContextFactory, IHttpClientFactory httpClientFactory)
        {
            s_processor = processor;
            s_clientContextFactory = clientContextFactory;
            s_httpClientFactory = httpClientFactory;
        }

        private static PackageProcessor Processor
        {
            get
            {
                if (s_processor == null)
                {
                    var clientContextFactory = new DmfClientContextFactory();
                    var httpClientFactory = new DmfHttpClientFactory();
                    string folder = System.IO.Path.GetDirectoryName(typeof(BusinessProcessor).Assembly.Location);
                    Initialise(new PackageProcessor(false, null, "DMF", typeof(IDMFTreeView).Assembly.GetName().Version.ToString(),
                        folder, folder, "DMS", FilePathData(DataType.BuiltIn), FilePathData(DataType.Config), "3.19.2003.0",
                        FilePaths.ExtensionSubFolder_Path, FilePaths.Export_Location, FilePaths.Output_Location,
                        FilePaths.AppData_Roaming_DMF_Licence_Location, FilePaths.Diagnostics_Location, FilePaths.Payload_Source_Location,
                        FilePaths.Payload_Destination_Location, FilePaths.Configuration_Source_Location, clientContextFactory, httpClientFactory),
                        clientContextFactory, httpClientFactory);
                }
                return s_processor;
            }
        }

        private static FilePathData FilePathData(DataType dataType)
        {
            return new FilePathData(
                FilePaths.Packages_FilePath(dataType, false), FilePaths.DeleteSiteLists_FilePath(dataType, false),
                FilePaths.FindSiteList_FilePath(dataType, false), FilePaths.SiteCollections_FilePath(dataType, false),
                FilePaths.SiteContentTypes_AdditionalSettings_FilePath(dataType, false), FilePaths.SiteListContents_FilePath(dataType, false),
                FilePaths.SiteListItems_FilePath(dataType, false), FilePaths.SiteLists_AdditionalSettings_FilePath(dataType, false),
                FilePaths.SiteLists_CalculatedColumns_FilePath(dataType, false), FilePaths.SiteLists_ColumnDefaultValues_FilePath(dataType, false),
                FilePaths.SiteLists_ContentTypes_AddColumns_FilePath(dataType, false), FilePaths.SiteLists_ContentTypes_HideColumns_FilePath(dataType, false),
                FilePaths.SiteLists_ContentTypes_RequiredColumns_FilePath(dataType, false), FilePaths.SiteLists_DeleteContentTypes_FilePath(dataType, false),
                FilePaths.SiteLists_DeleteViews_FilePath(dataType, false), FilePaths.Sites_FilePath(dataType, false),
                FilePaths.Teams_FilePath(dataType, false), FilePaths.Channels_FilePath(dataType, false),
                FilePaths.SiteColumns_FilePath(dataType, false), FilePaths.SiteContentTypes_FilePath(dataType, false),
                FilePaths.SiteCollectionFeatures_FilePath(dataType, false), FilePaths.SiteLists_FilePath(dataType, false),
                FilePaths.TermSets_FilePath(dataType, false), FilePaths.RuleUI_FilePath(dataType, false),
                FilePaths.UI_FilePath(dataType, false), FilePaths.SearchConfigurations_FilePath(dataType, false));
        }

        /// <summary>
        /// The menu of the context's key as UI.xml holds it, unfiltered (for the command's title);
        /// an error response (fallback title) when it cannot be read.
        /// </summary>
        public static UIMenuResponse GetMenuResponse(UIMenuContext menuContext)
        {
            try
            {
                return new UIMenuResponse(menuContext, GetMenu(menuContext));
            }
            catch (Exception ex)
            {
                return new UIMenuResponse(menuContext, ex);
            }
        }

        /// <summary>
        /// The menu of the context's key with only the options that can work on the item.
        /// </summary>
        public static UIMenuResponse GetMenuResponse(UIMenuContext menuContext, SpItem spItem)
        {
            try
            {
                UIMenuResponse response = Processor.ExecuteUIFiltering(GetMenu(menuContext), spItem);
                return response.Successful ? response : new UIMenuResponse(menuContext, new ProvisioningException(response.ErrorMessage));
            }
            catch (Exception ex)
            {
                return new UIMenuResponse(menuContext, ex);
            }
        }

        private static UIMenu GetMenu(UIMenuContext menuContext)
        {
            MasterData masterData = XmlDataHelper.LoadMasterData(MasterDataType.Menu, Processor.BuiltInFilePathData, Processor.CustomFilePathData, null);
            return masterData.UIData.Menus.FirstOrDefault(menu => string.Equals(menu.Key, menuContext.Key, StringComparison.OrdinalIgnoreCase))
                ?? throw new ProvisioningException($"Menu '{menuContext.Key}' is not in UI.xml.");
        }

        /// <summary>
        /// The item of the tree as the engine sees it.
        /// </summary>
        public static SpItem ToSpItem(IDMFTreeViewItem item) =>
            new SpItem(DmfToPnpConverter.ToPnpSpScope(item.BaseItemType), item.Path, item.WebUrl, item.WebAppUrl);

        /// <summary>
        /// Provisions one option of a package (from the menu) on the item; extra parameters (a new
        /// site's or list's details) are added by the caller's action.
        /// </summary>
        public static Task<IResult> ExecutePackageOptionAsync(UIMenu menu, string packageKey, string optionKey, SpItem spItem,
            bool includeList, bool repair, Action<PackageParameters> addParameters = null)
        {
            return Task.Run(() =>
            {
                PackageProcessor processor = Processor;
                var parameters = new PackageParameters(new CsomHelper(s_clientContextFactory), new HttpClientHelper(s_httpClientFactory), menu, spItem,
                    includeList, includeList, repair, repair);
                addParameters?.Invoke(parameters);
                return processor.ExecutePackageOption(packageKey, optionKey, spItem, parameters);
            });
        }

        /// <summary>
        /// Exports the item's configuration (the PnP handlers given) into the export folder.
        /// </summary>
        public static Task Execute_Export_Async(SpItem spItem, int handlersToProcess)
        {
            return Task.Run(() => Processor.ExecuteExport(spItem, handlersToProcess));
        }
    }
}
