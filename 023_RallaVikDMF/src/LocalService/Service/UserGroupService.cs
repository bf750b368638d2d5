/*
 * Serves IUserGroupService as a singleton WCF endpoint whose four queries each build a SharePoint
 * UserGroupService client and return its XmlNode result. Every method makes the same choice. When
 * servicePath.IsLiteServer() holds, the client is built from the web URL that
 * LiteServerUtils.GetWebUrlFromUrl derives from the path, with an extra true argument; otherwise
 * servicePath is passed as is. A new client is created per call, so no state is kept between
 * requests.
 */
using DMFUtilities;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System;
using System.Linq;
using System.ServiceModel;
using System.Xml;
using RallaVik.SharePoint.WebServices.DMF;
namespace RallaVik.DMF.LocalService.Service
{
    [ServiceBehavior(
        InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false,
        ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://services.example/localservices")]
    public class UserGroupService : IUserGroupService
    {
        #region Singleton members

        private UserGroupService() { }
        public static UserGroupService Current { get; } = new UserGroupService();

        #endregion

        #region IUserGroupService Members
        /// <summary>
        /// userLoginNames is forwarded as the node the caller built and is not inspected here.
        /// </summary>
        public XmlNode GetUserCollection(string servicePath, XmlNode userLoginNames)
        {
            if (servicePath.IsLiteServer())
            {
                // The same branch and constructor arguments are repeated in all four methods, so a
                // change to how lite servers are addressed has to be made in each of them.
                return new SharePoint.WebServices.DMF.UserGroupService(LiteServerUtils.GetWebUrlFromUrl(servicePath), true)
                    .GetUserCollection(userLoginNames);
            }
            return new SharePoint.WebServices.DMF.UserGroupService(servicePath)
                .GetUserCollection(userLoginNames);
        }
        public XmlNode GetUserCollectionFromGroup(string servicePath, string groupName)
        {
            if (servicePath.IsLiteServer())
            {
                return new SharePoint.WebServices.DMF.UserGroupService(LiteServerUtils.GetWebUrlFromUrl(servicePath), true)
                    .GetUserCollectionFromGroup(groupName);
            }
            // Non-lite path: the group name goes to a client built directly on servicePath.
            return new SharePoint.WebServices.DMF.UserGroupService(servicePath)
                .GetUserCollectionFromGroup(groupName);
        }
        public XmlNode GetUserCollectionFromSite(string servicePath)
        {
            if (servicePath.IsLiteServer())
            {
                return new SharePoint.WebServices.DMF.UserGroupService(LiteServerUtils.GetWebUrlFromUrl(servicePath), true)
                    .GetUserCollectionFromSite();
            }
            // Site-wide query; it takes no argument beyond the path that picks the client.
            return new SharePoint.WebServices.DMF.UserGroupService(servicePath)
                .GetUserCollectionFromSite();
        }
        public XmlNode GetUserInfo(string servicePath, string userLoginName)
        {
            if (servicePath.IsLiteServer())
            {
                return new SharePoint.WebServices.DMF.UserGroupService(LiteServerUtils.GetWebUrlFromUrl(servicePath), true)
                    .GetUserInfo(userLoginName);
            }
            return new SharePoint.WebServices.DMF.UserGroupService(servicePath)
                .GetUserInfo(userLoginName);
        }
        #endregion // IUserGroupService Members
    }
}
