/*
 * Writes field values to a single file's list item. UpdateFileProperties finds the configured
 * server by the URL's scheme and host, and splits the URL into web, list and item. It loads the
 * list and the item through two service clients, then hands both to FilePropertiesHelper to apply
 * the values.
 */
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.Interop.Utilities
{
    public class DMFItemUtility
    {
        /// <summary>
        /// Private constructor: the class only offers its static method.
        /// </summary>
        private DMFItemUtility() { }

        public static void UpdateFileProperties(string fileUrl, 
            string fileUniqueId, IEnumerable<IFieldValue> fieldValues)
        {
            var uri = new Uri(fileUrl);

            Server server = DMFUtilities.ServerCollection.Current[uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped)];
            SPLocation target = SPLocation.FromPath(fileUrl, true);
            var listsService = new ListsServiceClient(target.WebUrl, server);
            var service = new DMFServiceClient(target.WebUrl, server);

            miveRenList List = new miveRenList(listsService.GetList(target.ListId.ToString(), target.WebUrl), target.ListPath);
            List.ListUrl = target.ListPath;

            miveRenListItem FileListItem = FilePropertiesHelper.GetListItemFromPath(service, target.WebUrl, fileUrl, fileUniqueId, target.ListId.ToString());

            FilePropertiesHelper.UpdateProperties(listsService, service, List, FileListItem, fieldValues, server, null);
        }
    }
}
