using System.Xml;

namespace RallaVik.SharePoint.WebServices.Core
{
    using RallaVik.SharePoint.WebServices.Core.UserGroup;
    public abstract class UserGroupService : mvSPwebService<UserGroup.UserGroup>
    {
        #region Constructors
        /// <summary>
        /// Create instance of service with the service server address, leave it to detect the authentication mode.
        /// </summary>
        /// <param name="serverPath">The service root uri.</param>
        public UserGroupService(string serverPath) : base(serverPath)
        {
            // Relative to the server path given to the base constructor.
            this.serviceRelPath = "/_vti_bin/usergroup.asmx";
        }

        /// <summary>
        /// Create instance of service with the service server address and authentication mode.
        /// </summary>
        /// <param name="serverPath">The service root uri.</param>
        /// <param name="isWebpath">Whether the service path is SharePoint subsite</param>
        public UserGroupService(string serverPath, bool isWebpath) : base(serverPath, isWebpath)
        {
            // Same endpoint as the other constructor; only the subsite flag differs.
            this.serviceRelPath = "/_vti_bin/usergroup.asmx";
        }
        #endregion

        #region Properties
        /// <summary>
        /// Null when the base class holds a client of another type; every call below would then
        /// fail inside the invoked lambda.
        /// </summary>
        private UserGroup.UserGroup userGroupService
        {
            get
            {
                return this.service as UserGroup.UserGroup;
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// Produces a list of SharePoint groups containing SharePoint groups or users that match a set of specified login names.
        /// </summary>
        /// <param name="userLoginNames">XML containing the login names of the users.</param>
        /// <returns>This operation returns a string containing an XML Schema fragment that defines the return value.</returns>
        public XmlNode GetUserCollection(XmlNode userLoginNames)
        {
            // invokeWebMethod wraps each call, so a reply that is not an XmlNode comes back as
            // null rather than throwing.
            return invokeWebMethod(() => userGroupService.GetUserCollection(userLoginNames)) as XmlNode;
        }

        /// <summary>
        /// Produces a list of users who belong to the specified group.
        /// </summary>
        /// <param name="groupName">The name of the group.</param>
        /// <returns>This operation returns a string containing an XML Schema fragment that defines the return value.</returns>
        public XmlNode GetUserCollectionFromGroup(string groupName)
        {
            return invokeWebMethod(() => userGroupService.GetUserCollectionFromGroup(groupName)) as XmlNode;
        }

        /// <summary>
        /// Produces a list of site users.
        /// </summary>
        /// <returns>This operation returns a string containing an XML Schema fragment that defines the return value.</returns>
        public XmlNode GetUserCollectionFromSite()
        {
            return invokeWebMethod(() => userGroupService.GetUserCollectionFromSite()) as XmlNode;
        }

        /// <summary>
        /// Produces information about a specified user.
        /// </summary>
        /// <param name="userLoginName">The login name of the user.</param>
        /// <returns>This operation returns a string containing an XML Schema fragment that defines the return value.</returns>
        public XmlNode GetUserInfo(string userLoginName)
        {
            return invokeWebMethod(() => userGroupService.GetUserInfo(userLoginName)) as XmlNode;
        }
        #endregion
    }
}
