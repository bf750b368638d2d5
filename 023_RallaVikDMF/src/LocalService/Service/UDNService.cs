using System;
using System.IO;
using System.Linq;
using System.Xml;
using DMFUtilities;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF.Authenticated;
using RallaVik.DMF.LocalService.Library.Repositories;
using RallaVik.DMF.LocalService.Library.Services;
using RallaVik.DMF.LocalService.Models;
using RallaVik.DMF.ServiceTypes.DataTypes;
using RallaVik.DMF.ServiceTypes.UDNofficeFormsServer;
using RallaVik.DMF.WPFExtensions;
using Hangfire.Common;
using Hangfire.Processing;
using Microsoft.VisualStudio.Threading;
using static RallaVik.DMF.LocalService.Utilities.CSOPIConstants;
using System.Collections.Concurrent;
using Hangfire;
using RallaVik.DMF.WPFExtensions.ViewModels;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.Utilities;
using static RallaVik.DMF.LocalService.Utilities.SOAPServicesDiscoveryConstants;
using Hangfire.Server;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.LocalService.Service.Utilities;
using System.Data.SqlClient;
using System.Security.Cryptography;
using RallaVik.DMF.ServiceTypes.UDNofficeFormsServer.Extensions;
using FileAttributes = System.IO.FileAttributes;
using System.Text.Json;
using RallaVik.DMF.LocalService.Service.Library;
using System.Security.Claims;
using RallaVik.DMF.LocalService.Service.Library.Repositories;
using RallaVik.DMF.LocalService.Service.Library.Helpers;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// Every call builds a fresh SharePoint UDNService client for the authority of the given URL,
    /// so no connection state is kept between calls.
    /// </summary>
    [ServiceBehavior(
        InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false,
        ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://services.example/localservices")]
    public class UDNService : IUDNService
    {
        #region Singleton members

        private UDNService() { }
        public static UDNService Current { get; } = new UDNService();

        #endregion

        #region IUDNService Members
        /// <summary>
        /// This always reports ready; nothing is checked.
        /// </summary>
        public bool CheckReady()
        {
            return true;
        }

        public XmlElement GetInfo(string url)
        {
            return new SharePoint.WebServices.DMF.UDNService(url.GetPathAuthority()).GetInfo(url);
        }

        [Obsolete]
        public void UpdateLocationForId(string id, string oldserverrealtiveurl, string newserverrelativeurl, string oldserverurl)
        {
            // The client is addressed by the authority of oldserverurl, so the old and new
            // locations must be on the same server.
            new SharePoint.WebServices.DMF.UDNService(oldserverurl.GetPathAuthority()).UpdateLocationForId(id, oldserverrealtiveurl, newserverrelativeurl);
        }

        public void EnsureLocationForDocumentId(string documentId, string oldFileUrl, string newFileUrl)
        {
            // The target server comes from oldFileUrl's authority, so newFileUrl is expected to
            // live on that same server.
            new SharePoint.WebServices.DMF.UDNService(oldFileUrl.GetPathAuthority()).EnsureLocationForDocumentId(documentId, oldFileUrl, newFileUrl);
        }

        public string GetVersion(string url)
        {           
            return new SharePoint.WebServices.DMF.UDNService(url.GetPathAuthority()).GetVersion();
        }
        #endregion // IUDNService Members
    }

}
