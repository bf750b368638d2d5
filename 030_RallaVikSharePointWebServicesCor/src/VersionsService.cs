/*
 * Wraps the SharePoint Versions web service for restoring, deleting and listing a file's versions.
 * Each method hands a lambda to invokeWebMethod in the base class, which supplies a pooled,
 * authenticated client before the lambda runs, and then casts the object result to XmlNode.
 */
using RallaVik.SharePoint.WebServices.Core.Versions;
using System.Runtime.ExceptionServices;
using System.Web.Services.Protocols;
using System.Xml;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class VersionsService : mvSPwebService<Versions.Versions>
    {

        public VersionsService(string serverPath) : base(serverPath)
        {
            serviceRelPath = "/_vti_bin/Versions.asmx";
        }

        public VersionsService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            serviceRelPath = "/_vti_bin/Versions.asmx";
        }

        /// <summary>
        /// Returns the client that invokeWebMethod stores right before it runs the lambda, so each
        /// lambda calls the client picked for that invocation.
        /// </summary>
        private Versions.Versions versionsService
        {
            get
            {
                return service;
            }
        }

        public XmlNode RestoreVersion(string fileName, string fileVersion)
        {
            return (XmlNode)invokeWebMethod(() => versionsService.RestoreVersion(fileName, fileVersion));
        }

        public XmlNode DeleteVersion(string fileName, string fileVersion)
        {
            return (XmlNode)invokeWebMethod(() => versionsService.DeleteVersion(fileName, fileVersion));
        }

        public XmlNode DeleteAllVersions(string fileName)
        {
            return (XmlNode)invokeWebMethod(() => versionsService.DeleteAllVersions(fileName));
        }

        public XmlNode GetVersions(string fileName)
        {
            return (XmlNode)invokeWebMethod(() => versionsService.GetVersions(fileName));
        }

    }
}
