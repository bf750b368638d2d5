using System.Xml;
using RallaVik.SharePoint.WebServices.Core.Views;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class ViewsService : mvSPwebService<Views.Views>
    {
        #region Constructors
        /// <summary>
        /// Create instance of ViewsService with the service server address, leave it to detect the authentication mode.
        /// </summary>
        /// <param name="serverPath">The service root uri.</param>
        public ViewsService(string serverPath)
            : base(serverPath)
        {
            // Relative to the server path given to the base constructor.
            this.serviceRelPath = "/_vti_bin/views.asmx";
        }

        /// <summary>
        /// Create instance of ViewsService with the service server address and authentication mode.
        /// </summary>
        /// <param name="serverPath">The service root uri.</param>
        /// <param name="isWebpath">Whether the service path is SharePoint subsite</param>
        public ViewsService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            this.serviceRelPath = "/_vti_bin/views.asmx";
        }
        #endregion

        #region Properties
        /// <summary>
        /// Null when the base class holds a client of another type.
        /// </summary>
        private Views.Views viewsService
        {
            get
            {
                return this.service as Views.Views;
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// Returns all of the views that exist for a given list.
        /// </summary>
        /// <returns>XML views</returns>
        public XmlNode GetViewCollection(string listName)
        {
            // A reply that is not an XmlNode comes back as null.
            return invokeWebMethod(() => viewsService.GetViewCollection(listName)) as XmlNode;
        }

        /// <summary>
        /// Returns a view that exists for a given list.
        /// </summary>
        /// <param name="listName">List name</param>
        /// <param name="viewName">View name</param>
        /// <returns>XML view</returns>
        public XmlNode GetView(string listName, string viewName)
        {
            return invokeWebMethod(() => viewsService.GetView(listName, viewName)) as XmlNode;
        }
        #endregion
    }
}
