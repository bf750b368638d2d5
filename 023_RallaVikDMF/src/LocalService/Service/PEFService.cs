// DMF LocalService

using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using DMFUtilities;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using System.Runtime.Caching;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// One shared instance serves all WCF calls concurrently. The methods keep no fields, so shared
    /// state lives only in LocalServiceCache.
    /// </summary>
    [ServiceBehavior(InstanceContextMode=InstanceContextMode.Single, IncludeExceptionDetailInFaults=true, UseSynchronizationContext=false, ConcurrencyMode=ConcurrencyMode.Multiple, Namespace="http://rallavik.com.au/localservices")]

    public class PEFService : IPEFService
    {
        /// <summary>
        /// This is the only instance, because the constructor is private.
        /// </summary>
        public static PEFService Current { get; }

        static PEFService()
        {
            Current = new PEFService();
        }

        private PEFService()
        {
        }

        #region IPEFService Members
        /// <summary>
        /// Picks the first configured server with tracking enabled and returns its original URL
        /// with the surrounding slashes trimmed and the text lowercased, so Host/Sites/Mail/
        /// becomes host/sites/mail. No such server, or any error, yields an empty string.
        /// </summary>
        public static string GetPredictiveEmailFilingServer()
        {
            string servername = string.Empty;
            try
            {
                IEnumerable<Server> serversList;
                serversList = from s in LocalServiceTray.GetServers() where s.EnableTracking select s;
                if (serversList.FirstOrDefault() != null)
                {
                    servername = serversList.FirstOrDefault().path.OriginalString.Trim('/').ToLowerInvariant();
                }
                else
                {
                    servername = string.Empty;
                }
            }
            catch
            {
                servername = string.Empty;
            }
            return servername;
        }

        /// <summary>
        /// Builds a new wrapper for url on every call. timeoutmultiplier defaults to 1, and no
        /// caller here changes it.
        /// </summary>
        private DMFServiceWrapper dmfService(string url, int timeoutmultiplier = 1)
        {
            return new DMFServiceWrapper(url, timeoutmultiplier: timeoutmultiplier);
        }

        /// <summary>
        /// Performs no work and never throws.
        /// </summary>
        public void CheckReady()
        {
        }

        /// <summary>
        /// The pass-through operations forward their arguments unchanged to a fresh wrapper for url
        /// and return its reply.
        /// </summary>
        public string GetBulkSuggestedTrackingLocations(string url, string[] items)
        {
            return dmfService(url).GetBulkSuggestedTrackingLocations(items);
        }

        public string AddTrackingTag(string url, string trackingTagXML)
        {
            return dmfService(url).AddTrackingTag(trackingTagXML);
        }

        public bool DeleteTrackingTag(string url, string tagId)
        {
            return dmfService(url).DeleteTrackingTag(tagId);
        }

        /// <summary>
        /// Asks the server for suggested locations and returns its XML only when HasPEFLicence
        /// accepts it; otherwise the result is an empty string.
        /// </summary>
        public string GetSuggestedLocations(string url, string itemsXml)
        {
            var licenceStatus = String.Empty;
            var expiryDate = DateTime.MinValue;
            var hasLicence = true;
            var docXml = string.Empty;

            try
            {
                // If this call throws, docXml stays empty, and the catch below logs the error
                // before that empty string is returned.
                docXml = dmfService(url).GetSuggestedLocations(itemsXml);

                // licenceStatus and expiryDate are filled from the response's root attributes even
                // when the check fails.
                if (!HasPEFLicence(docXml, out licenceStatus, out expiryDate))
                {
                    hasLicence = false;
                    docXml = string.Empty;
                }

                var newDoc = new XmlDocument();
                var licElement = newDoc.CreateNode(XmlNodeType.Element, "", "Licence", "") as XmlElement;
                newDoc.AppendChild(licElement);

                var hasLicAttribute = newDoc.CreateAttribute("HasLicence");
                hasLicAttribute.Value = hasLicence.ToString();
                licElement.Attributes.Append(hasLicAttribute);

                var licenceStatusAttribute = newDoc.CreateAttribute("LicenceStatus");
                licenceStatusAttribute.Value = licenceStatus;
                licElement.Attributes.Append(licenceStatusAttribute);

                var licenceExpiryAttribute = newDoc.CreateAttribute("LicenceExpiryDate");
                licenceExpiryAttribute.Value = expiryDate.ToShortDateString();
                licElement.Attributes.Append(licenceExpiryAttribute);

                var serverNameAttribute = newDoc.CreateAttribute("ServerName");
                serverNameAttribute.Value = GetPredictiveEmailFilingServer();
                licElement.Attributes.Append(serverNameAttribute);
                var policy = new CacheItemPolicy();
                    policy.AbsoluteExpiration =
                        ObjectCache.InfiniteAbsoluteExpiration;

            }
            catch (Exception ex)
            {
                Trace.WriteError(ex.ToString());

                var newDoc = new XmlDocument();
                var licElement = newDoc.CreateNode(XmlNodeType.Element, "", "Licence", "") as XmlElement;
                newDoc.AppendChild(licElement);

                var hasLicAttribute = newDoc.CreateAttribute("HasLicence");
                hasLicAttribute.Value = "false";
                licElement.Attributes.Append(hasLicAttribute);

                var licenceStatusAttribute = newDoc.CreateAttribute("LicenceStatus");
                licenceStatusAttribute.Value = LicenceStatus.Unknown.ToString();
                licElement.Attributes.Append(licenceStatusAttribute);

                var licenceExpiryAttribute = newDoc.CreateAttribute("LicenceExpiryDate");
                licenceExpiryAttribute.Value = DateTime.Now.ToString();
                licElement.Attributes.Append(licenceExpiryAttribute);

                var serverNameAttribute = newDoc.CreateAttribute("ServerName");
                serverNameAttribute.Value = GetPredictiveEmailFilingServer();
                licElement.Attributes.Append(serverNameAttribute);
                var policy = new CacheItemPolicy();
                    policy.AbsoluteExpiration =
                        ObjectCache.InfiniteAbsoluteExpiration;
            }
            return docXml;
        }

        public string CreateEmailTag(string url, string itemsXml)
        {
            return dmfService(url).CreateEmailTag(itemsXml);
        }

        public string DeleteEmailTag(string url, string itemsXml)
        {
            return dmfService(url).DeleteEmailTag(itemsXml);
        }

        /// <summary>
        /// Log messages sent by clients are written to the service's trace.
        /// </summary>
        public void LogError(string message)
        {
            Trace.WriteError(message);
        }

        public void LogInformation(string message)
        {
            Trace.WriteInformation(message);
        }

        public void LogWarning(string message)
        {
            Trace.WriteWarning(message);
        }

        /// <summary>
        /// Reads licence state from attributes on the root element of the server's XML. It returns
        /// true only when licenceactivated is true (in any case) and the expiry date has not
        /// passed. In that branch the status is Expired, NearExpiry or left empty; otherwise the
        /// server's message is mapped to a status by its leading text.
        /// </summary>
        internal bool HasPEFLicence(string docXml, out string licencestatus, out DateTime expiryDate)
        {
            var licenceProductActivationStatus = true;
            licencestatus = string.Empty;
            expiryDate = DateTime.MinValue;
            try
            {
                var document = new XmlDocument();
                document.LoadXml(docXml);
                var rootElement = document.DocumentElement;

                // Attribute names must match exactly; only the values of licenceactivated and
                // nearexpirydate are compared ignoring case.
                if (rootElement.Attributes.GetNamedItem("licenceactivated") != null &&
                    rootElement.Attributes.GetNamedItem("licenceactivated").Value.ToLowerInvariant() == "true")
                {
                    //has PEF Licence Activated                            
                    licenceProductActivationStatus = true;
                    // Example: licenceactivated="TRUE" with a past licenceexpirydate returns false
                    // with status Expired, yet expiryDate is still set below.
                    if (rootElement.Attributes.GetNamedItem("licenceexpirydate") != null &&
                        Convert.ToDateTime(rootElement.Attributes.GetNamedItem("licenceexpirydate").Value) < DateTime.Now)
                    {
                        licenceProductActivationStatus = false;
                        licencestatus = LicenceStatus.Expired.ToString();
                    }
                    else if (rootElement.Attributes.GetNamedItem("nearexpirydate") != null &&
                             rootElement.Attributes.GetNamedItem("nearexpirydate").Value.ToLowerInvariant() == "true")
                    {
                        licencestatus = LicenceStatus.NearExpiry.ToString();
                    }

                    // An activated licence must carry licenceexpirydate; without it this read
                    // throws, and the catch returns false with status Unknown.
                    expiryDate = Convert.ToDateTime(rootElement.Attributes.GetNamedItem("licenceexpirydate").Value);
                }
                else
                {
                    licenceProductActivationStatus = false;
                    // A missing licencestatus attribute, or a message that matches none of the
                    // prefixes below, leaves the status empty.
                    if (rootElement.Attributes.GetNamedItem("licencestatus") != null)
                    {
                        string idicatedlicencestatus = rootElement.Attributes.GetNamedItem("licencestatus").Value;
                        if (idicatedlicencestatus.StartsWith("Could not load RallaVik licence XML"))
                        {
                            licencestatus = LicenceStatus.Unknown.ToString();
                        }
                        else if (idicatedlicencestatus.StartsWith("No license found, server may not be activated."))
                        {
                            licencestatus = LicenceStatus.NotFound.ToString();
                        }
                        else if (idicatedlicencestatus.StartsWith("RallaVik DMF or RallaVik Message licence has not been found."))
                        {
                            licencestatus = LicenceStatus.DMForMessageNotFound.ToString();
                        }
                        else if (idicatedlicencestatus.StartsWith("RallaVik licence has been found but Predictive Email Filing is not activated."))
                        {
                            licencestatus = LicenceStatus.NotActivated.ToString();
                        }
                    }
                }
            }
            catch (Exception)
            {
                // Malformed XML, or a date that Convert.ToDateTime cannot parse in the current
                // culture, also ends here.
                licenceProductActivationStatus = false;
                licencestatus = LicenceStatus.Unknown.ToString();
            }
            return licenceProductActivationStatus;
        }

        /// <summary>
        /// Checks whether url names a folder inside its SharePoint web.
        /// </summary>
        public bool IsPathValid(string url)
        {
            try
            {
                var webUrl = LiteServerUtils.GetWebUrlFromUrl(url);
                // A url that is itself the web address counts as valid without any query.
                if (webUrl == url)
                    return true;
                // The second argument is true when the server reports major version 14.
                using (var ctx = new miveRenClientContext(webUrl, LiteServerUtils.GetServerMajorVersion(webUrl) == 14))
                {
                    var web = ctx.Web;
                    var relativeUrl = LiteServerUtils.GetServerRelativeURLForLiteServer(webUrl, url);
                    Folder folder=null ;
                    // The server-relative url is decoded first; online servers then take the
                    // path form.
                    if (ServiceUtils.Is365Server(webUrl))
                    {
                        folder = web.GetFolderByServerRelativePath(ResourcePath.FromDecodedUrl(Uri.UnescapeDataString(relativeUrl)));
                    }
                    else
                    {
                        folder = web.GetFolderByServerRelativeUrl(HttpUtility.UrlDecode(relativeUrl));
                    }

                    // Loading ListItemAllFields lets the type check below tell folders from files,
                    // and a file returns false.
                    ctx.Load(folder, x => x.Name, x=>x.ListItemAllFields);
                    ctx.ExecuteQuery();
                    return (folder.ListItemAllFields.FileSystemObjectType == FileSystemObjectType.Folder);
                }
            }
            catch (ServerObjectNullReferenceException)
            {
                // This error, InvalidQueryExpressionException, and a ServerException of type
                // InvalidClientQueryException all count as valid. Any other ServerException
                // returns false, and other exception types reach the caller.
                return true;
            }
            catch (InvalidQueryExpressionException)
            {
                return true;
            }
            catch (ServerException ex)
            {
                if (ex.ServerErrorTypeName == "Microsoft.SharePoint.Client.InvalidClientQueryException")
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Caches the first Keywords element of the user PEF XML under a key built from
        /// "UserDefinedTagsRegex" and the tracking server url. Without that element the cached
        /// value is left as it was, and parse errors are logged as warnings.
        /// </summary>
        public void SetUserDefinedTagSettings(string trackingServerUrl, string userPefXml)
        {
            try
            {
                var doc = XDocument.Parse(userPefXml);
                if (doc.Descendants("Keywords").Count()>0)
                {
                    var element = doc.Descendants("Keywords").First();
                    LocalServiceCache.Default.Set(
                        LocalServiceCache.BuildCacheKey(new[] {"UserDefinedTagsRegex", trackingServerUrl}),
                        element);
                }
            }
            catch (Exception e)
            {
                Trace.WriteWarning(e.ToString());
            }
        }

        /// <summary>
        /// Caches the customtagprefix attribute of the first Fields element under a key built from
        /// "CustomTagPrefix" and the server url. XML with no Fields element makes First throw; the
        /// error is logged and the cache is left unchanged.
        /// </summary>
        public void SetCustomTagPrefix(string trackingServerUrl, string userPefXml)
        {
            try
            {
                var doc = XDocument.Parse(userPefXml);
                if (doc.Descendants("Fields").First().Attribute("customtagprefix") != null)
                {
                    LocalServiceCache.Default.Set(
                        LocalServiceCache.BuildCacheKey(new []{"CustomTagPrefix", trackingServerUrl}),
                        doc.Descendants("Fields").First().Attribute("customtagprefix")
                            .Value);
                }
            }
            catch (Exception e)
            {
                Trace.WriteWarning(e.ToString());
            }
        }

        /// <summary>
        /// Reads the entry SetUserDefinedTagSettings stored, using the same key parts.
        /// </summary>
        public XElement GetUserDefinedTagSettings(string trackingServerUrl)
        {
            return LocalServiceCache.Default.Get<XElement>(LocalServiceCache.BuildCacheKey(new[] { "UserDefinedTagsRegex", trackingServerUrl }));
        }

        /// <summary>
        /// Counterpart of SetCustomTagPrefix, built from the same key parts.
        /// </summary>
        public string GetCustomTagPrefix(string trackingServerUrl)
        {
            return
                LocalServiceCache.Default.Get<string>(
                    LocalServiceCache.BuildCacheKey(new[] {"CustomTagPrefix", trackingServerUrl}));
        }
        #endregion
    }
}
