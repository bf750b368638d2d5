/*
 * Exposes the SharePoint Lists web service on top of the shared base class. Each public method
 * wraps one call to the generated Lists client in a lambda and hands it to invokeWebMethod, which
 * finds or creates a pooled, authenticated client before running it. The object result is then
 * cast to the operation's type: an XmlNode for queries and updates, and a bool for check-in,
 * check-out and undo.
 */
using RallaVik.SharePoint.WebServices.Core.Lists;
using System;
using System.Xml;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class ListsService : mvSPwebService<Lists.Lists>
    {
        public ListsService(string serverPath)
            : base(serverPath)
        {
            // The base class combines this relative path with the mapped server path on every
            // call, so it has to be set before any web method runs.
            serviceRelPath = "/_vti_bin/lists.asmx";
        }

        public ListsService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            serviceRelPath = "/_vti_bin/lists.asmx";
        }

        /// <summary>
        /// Returns the client that invokeWebMethod stores just before it runs the lambda, so inside
        /// each lambda this resolves to the client chosen for that call.
        /// </summary>
        private Lists.Lists listsService
        {
            get
            {
                return service;
            }
        }

        public XmlNode GetList(string listName)
        {
            return (XmlNode)invokeWebMethod(() => listsService.GetList(listName));
        }

        public XmlNode GetListCollection()
        {
            return (XmlNode)invokeWebMethod(() => listsService.GetListCollection());
        }

        private static int i = 0;

        public XmlNode GetListContentType(string listName, string contentTypeId)
        {
            var result = ((XmlNode)invokeWebMethod(() => listsService.GetListContentType(listName, contentTypeId)));
            i++;
            return result;
        }

        public XmlNode GetListContentTypes(string listName, string contentTypeId)
        {
            return (XmlNode)invokeWebMethod(() => listsService.GetListContentTypes(listName, contentTypeId));
        }

        public XmlNode GetListItems(string listName, string viewName, XmlNode query,
            XmlNode viewFields, string rowLimit, XmlNode queryOptions, string webID)
        {
            var response = invokeWebMethod(() => listsService.GetListItems(listName,
            viewName, query, viewFields, rowLimit, queryOptions, webID));

            // Unlike the other wrappers, this one checks the response type: any result that is not
            // an XmlNode is taken to be an error message string and raised as a plain Exception.
            if (response is XmlNode)
            {
                return (XmlNode)response;
            }
            else
            {
                throw new Exception((string)response);
            }

        }

        public XmlNode UpdateListItems(string listName, XmlNode updates)
        {
            return (XmlNode)invokeWebMethod(() => listsService.UpdateListItems(listName, updates));
        }

        public bool CheckOutFile(string pageUrl, string checkoutToLocal, string lastmodified)
        {
            return (bool)invokeWebMethod(() => listsService.CheckOutFile(pageUrl, checkoutToLocal, lastmodified));
        }

        public bool CheckInFile(string pageUrl, string comment, string CheckinType)
        {
            return (bool)invokeWebMethod(() => listsService.CheckInFile(pageUrl, comment, CheckinType));
        }

        public bool UndoCheckOut(string pageUrl)
        {
            return (bool)invokeWebMethod(() => listsService.UndoCheckOut(pageUrl));
        }

    }
}
