/*
 * Exposes IUDNService as a singleton WCF endpoint that forwards each request to the SharePoint
 * web-service client of the same name. Each call builds a new client from the authority of a URL
 * it was given and returns the client's result unchanged. CheckReady always returns true without
 * contacting any server.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml;
using DMFUtilities;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.DMF;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.DMF.WPFExtensions;
using Hangfire.Common;
using Hangfire.Processing;
using Microsoft.VisualStudio.Threading;
using System.Collections.Concurrent;
using Hangfire;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.Utilities;
using Hangfire.Server;
using RallaVik.DMF.LocalService.Utilities;
using System.Data.SqlClient;
using System.Security.Cryptography;
using FileAttributes = System.IO.FileAttributes;
using System.Text.Json;
using System.Security.Claims;

namespace RallaVik.DMF.LocalService.Service
{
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
        public bool CheckReady()
        {
            return true;
        }

        public XmlElement GetInfo(string url)
        {
            // The client is bound only to the authority of url, while the full url is handed to
            // GetInfo.
            return new SharePoint.WebServices.DMF.UDNService(url.GetPathAuthority()).GetInfo(url);
        }

        [Obsolete]
        public void UpdateLocationForId(string id, string oldserverrealtiveurl, string newserverrelativeurl, string oldserverurl)
        {
            // The authority comes from oldserverurl, so the request goes to the server that held
            // the old location; both relative URLs are passed through unchanged.
            new SharePoint.WebServices.DMF.UDNService(oldserverurl.GetPathAuthority()).UpdateLocationForId(id, oldserverrealtiveurl, newserverrelativeurl);
        }

        public void EnsureLocationForDocumentId(string documentId, string oldFileUrl, string newFileUrl)
        {
            // The request is sent to the host of oldFileUrl, and newFileUrl is only passed through
            // to the client.
            new SharePoint.WebServices.DMF.UDNService(oldFileUrl.GetPathAuthority()).EnsureLocationForDocumentId(documentId, oldFileUrl, newFileUrl);
        }

        public string GetVersion(string url)
        {           
            // Only the authority of url reaches the client, and the rest of the path is dropped.
            return new SharePoint.WebServices.DMF.UDNService(url.GetPathAuthority()).GetVersion();
        }
        #endregion // IUDNService Members
    }

}
