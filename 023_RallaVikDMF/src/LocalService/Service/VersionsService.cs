/*
 * Serves IVersionsService as a singleton WCF endpoint that lists, deletes and restores file
 * versions through the SharePoint versions web-service client. Each method chooses between a
 * lite-server path, where the client is built from the derived web URL, and a direct path that
 * uses the given url. In the delete and restore methods the lite path also URL-encodes the file
 * name. For 365 servers, GetVersions reads the current file and its history over REST as Atom XML
 * and rebuilds them into a SOAP-shaped results element, falling back to the SOAP call if any step
 * throws. GetVersions returns null on other failures, and RestoreVersion rethrows SOAP faults as
 * plain exceptions.
 */
using System;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using SPVersions = RallaVik.SharePoint.WebServices.DMF.VersionsService;
using DMFUtilities;
using System.ServiceModel;
using System.ServiceModel.Activation;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.LocalService.Utilities;
using System.Xml.Linq;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.LocalService.Service
{
    [ServiceBehavior(
        InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false,
        ConcurrencyMode = ConcurrencyMode.Multiple,
        Namespace = "http://services.example/localservices")]
    public class VersionsService : IVersionsService
    {
        #region Singleton members

        private VersionsService() { }
        public static VersionsService Current { get; } = new VersionsService();

        #endregion

        #region IVersionsService Members
        public void CheckReady() { }
        /// <summary>
        /// The lite path encodes the components of fileName before sending it, while the direct
        /// path sends it unchanged. Either result is cast to XmlElement, so a reply that is not an
        /// element throws InvalidCastException.
        /// </summary>
        public XmlElement DeleteAllVersions(string url, string fileName)
        {
            if (url.IsLiteServer())
            {
                var sv = new SPVersions(LiteServerUtils.GetWebUrlFromUrl(url), true);
                var filename = DMFUtilities.UrlUtility.EncodeUrlComponents(fileName);
                return (XmlElement)sv.DeleteAllVersions(filename);
            }
            return (XmlElement)new SPVersions(url).DeleteAllVersions(fileName);
        }
        /// <summary>
        /// Same path choice as DeleteAllVersions; fileVersion is passed unchanged on both paths.
        /// </summary>
        public XmlElement DeleteVersion(string url, string fileName, string fileVersion)
        {
            if (url.IsLiteServer())
            {
                var sv = new SPVersions(LiteServerUtils.GetWebUrlFromUrl(url), true);
                var filename = DMFUtilities.UrlUtility.EncodeUrlComponents(fileName);
                return (XmlElement)sv.DeleteVersion(filename, fileVersion);
            }
            return (XmlElement)new SPVersions(url).DeleteVersion(fileName, fileVersion);
        }

        /// <summary>
        /// On lite servers a given webPath takes the place of the web URL that would be derived
        /// from url.
        /// </summary>
        public XmlElement GetVersions(string url, string fileName, string webPath, string listId, string uniqueId)
        {
            try
            {
                if (url.IsLiteServer())
                {
                    // A blank or whitespace webPath is replaced with the web derived from url, so
                    // callers may leave it out.
                    if (string.IsNullOrWhiteSpace(webPath))
                    {
                        webPath = LiteServerUtils.GetWebUrlFromUrl(url);
                    }
                    var slq = new SPVersions(webPath, true);
                    XmlElement versionsElement = null;
                    // Only 365 servers try REST; other lite servers go straight to the SOAP
                    // GetVersions.
                    if (ServiceUtils.Is365Server(webPath))
                    {
                        try
                        {
                            //get the version information via a rest call for 365 servers.
                            XNamespace atomNamespace = "http://www.w3.org/2005/Atom"; 
                            XNamespace dataServicesNamespace = "http://schemas.microsoft.com/ado/2007/08/dataservices";
                            XNamespace dataServicesMetadataNamespace = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata";

                            // The authority comes from the web path with its trailing slash
                            // removed. relFileUrl is the file's server-relative URL, used by both
                            // REST requests below.
                            var authority = webPath.TrimEnd('/').GetPathAuthority();
                            var relFileUrl = webPath.GetServerRelativeURLForLiteServer(fileName);
                            var svCred = ServerCollection.Current[authority];

                            var restRequestURL = webPath.GetFileByServerRelativeUrlVersionsModifiedByExpanded(relFileUrl);
                            // The first request reads the file with its ModifiedBy link expanded,
                            // and its data becomes the first result element, describing the
                            // current version.
                            XDocument responseData = restRequestURL.CreateGET(webPath.TrimEnd('/')).GetResponse().GetResponseStream().LoadResponseXDocument();

                            XmlDocument newDocument = new XmlDocument();
                            // The root is named results in the SharePoint soap namespace. Each
                            // version is a result child with url, comments, size, createdByName,
                            // createdBy, createdRaw, created and version attributes.
                            XmlElement newResult = newDocument.CreateElement("results", "http://schemas.microsoft.com/sharepoint/soap");

                            XmlElement newversionelement = newDocument.CreateElement("result");
                           
                            XmlAttribute urlAttribute = newDocument.CreateAttribute("url");
                            // For the current version the url attribute is the file name as
                            // passed, not a full URL as in the history entries below.
                            urlAttribute.Value = fileName;
                            newversionelement.Attributes.Append(urlAttribute);

                            XmlAttribute commentAttribute = newDocument.CreateAttribute("comments");
                            commentAttribute.Value = responseData.Descendants(dataServicesNamespace + "CheckInComment").FirstOrDefault()?.Value;
                            newversionelement.Attributes.Append(commentAttribute);

                            XmlAttribute sizeAttribute = newDocument.CreateAttribute("size");
                            // Length is read without a null-conditional, so a response lacking it
                            // throws and sends control to the SOAP fallback.
                            sizeAttribute.Value = responseData.Descendants(dataServicesNamespace + "Length").FirstOrDefault().Value;
                            newversionelement.Attributes.Append(sizeAttribute);

                            XmlAttribute createdByDisplayAttribute = newDocument.CreateAttribute("createdByName");
                            // The display name is the Title inside the properties of the expanded
                            // ModifiedBy link. The chained null-conditionals turn any missing step
                            // into null instead of throwing.
                            createdByDisplayAttribute.Value = responseData.Descendants(atomNamespace + "link").Where(l => l.Attribute("title")?.Value == "ModifiedBy")?.FirstOrDefault()?.Descendants(dataServicesMetadataNamespace + "properties")?.FirstOrDefault()?.Elements(dataServicesNamespace + "Title")?.FirstOrDefault()?.Value;
                            newversionelement.Attributes.Append(createdByDisplayAttribute);

                            XmlAttribute createdByAttribute = newDocument.CreateAttribute("createdBy");
                            // For the current version, createdBy reads the same Title as
                            // createdByName.
                            createdByAttribute.Value = responseData.Descendants(atomNamespace + "link").Where(l => l.Attribute("title")?.Value == "ModifiedBy")?.FirstOrDefault()?.Descendants(dataServicesMetadataNamespace + "properties")?.FirstOrDefault()?.Elements(dataServicesNamespace + "Title")?.FirstOrDefault()?.Value;
                            newversionelement.Attributes.Append(createdByAttribute);

                            XmlAttribute createdRawAttribute = newDocument.CreateAttribute("createdRaw");
                            // createdRaw and created both hold the TimeLastModified text as it
                            // arrives, without reformatting.
                            createdRawAttribute.Value = responseData.Descendants(dataServicesNamespace + "TimeLastModified")?.FirstOrDefault()?.Value;
                            newversionelement.Attributes.Append(createdRawAttribute);

                            XmlAttribute createdAttribute = newDocument.CreateAttribute("created");
                            createdAttribute.Value = responseData.Descendants(dataServicesNamespace + "TimeLastModified")?.FirstOrDefault()?.Value;
                            newversionelement.Attributes.Append(createdAttribute);

                            XmlAttribute versionAttribute = newDocument.CreateAttribute("version");
                            // The current version's label gets an @ prefix, so UIVersionLabel 3.0
                            // becomes @3.0. If the label is missing, the concatenation leaves just
                            // @.
                            versionAttribute.Value = "@" + responseData.Descendants(dataServicesNamespace + "UIVersionLabel")?.FirstOrDefault()?.Value;
                            newversionelement.Attributes.Append(versionAttribute);

                            newResult.AppendChild(newversionelement);
                            newDocument.AppendChild(newResult);
                            // versionsElement is set before the history request. If that request
                            // throws, the catch replaces it with the SOAP result, so a partly
                            // built REST result is never returned.
                            versionsElement = newDocument.DocumentElement;

                            // The second request reads the version history, including creation
                            // times.
                            var restRequestTimeUrl = webPath.GetFileByServerRelativeUrlVersionsWithTimeCreated(relFileUrl);
                            var responseData1 = restRequestTimeUrl.CreateGET(webPath.TrimEnd('/')).GetResponse().GetResponseStream().LoadResponseXDocument();

                            // Entries come from the inline feed under the Versions link. If the
                            // link or the feed is missing, FirstOrDefault gives null and the next
                            // Elements call throws into the catch. Zero entries leave only the
                            // current-version result.
                            if (responseData1.Descendants(atomNamespace + "link").Where(l => l.Attribute("title")?.Value == "Versions").Elements(dataServicesMetadataNamespace + "inline").FirstOrDefault().Elements(atomNamespace + "feed").FirstOrDefault().Elements(atomNamespace + "entry").Count() > 0)
                            {
                                foreach (var entry in responseData1.Descendants(atomNamespace + "link").Where(l => l.Attribute("title")?.Value == "Versions").Elements(dataServicesMetadataNamespace + "inline").FirstOrDefault().Elements(atomNamespace + "feed").FirstOrDefault().Elements(atomNamespace + "entry"))
                                {
                                    newversionelement = newDocument.CreateElement("result");
                                    urlAttribute = newDocument.CreateAttribute("url");
                                    // A history url is absolute: webPath without its trailing
                                    // slash, a slash, then the entry Url without its leading
                                    // slash. For example, webPath site/ and Url /v/1/f.docx give
                                    // site/v/1/f.docx.
                                    urlAttribute.Value = webPath.TrimEnd('/') + "/" + entry.Descendants(dataServicesNamespace + "Url").FirstOrDefault().Value.TrimStart('/');
                                    newversionelement.Attributes.Append(urlAttribute);

                                    commentAttribute = newDocument.CreateAttribute("comments");
                                    commentAttribute.Value = entry.Descendants(dataServicesNamespace + "CheckInComment").FirstOrDefault().Value;
                                    newversionelement.Attributes.Append(commentAttribute);

                                    sizeAttribute = newDocument.CreateAttribute("size");
                                    // History sizes come from Size, while the current version used
                                    // Length.
                                    sizeAttribute.Value = entry.Descendants(dataServicesNamespace + "Size").FirstOrDefault().Value;
                                    newversionelement.Attributes.Append(sizeAttribute);

                                    createdByDisplayAttribute = newDocument.CreateAttribute("createdByName");
                                    createdByDisplayAttribute.Value = entry.Descendants(atomNamespace + "link").Where(l => l.Attribute("title")?.Value == "CreatedBy")?.FirstOrDefault()?.Descendants(dataServicesMetadataNamespace + "properties")?.FirstOrDefault()?.Elements(dataServicesNamespace + "Title")?.FirstOrDefault()?.Value;
                                    newversionelement.Attributes.Append(createdByDisplayAttribute);

                                    createdByAttribute = newDocument.CreateAttribute("createdBy");
                                    // Here createdBy takes LoginName, while createdByName takes
                                    // Title from the same CreatedBy link.
                                    createdByAttribute.Value = entry.Descendants(atomNamespace + "link").Where(l => l.Attribute("title")?.Value == "CreatedBy")?.FirstOrDefault()?.Descendants(dataServicesMetadataNamespace + "properties")?.FirstOrDefault()?.Elements(dataServicesNamespace + "LoginName")?.FirstOrDefault()?.Value;
                                    newversionelement.Attributes.Append(createdByAttribute);

                                    createdRawAttribute = newDocument.CreateAttribute("createdRaw");
                                    createdRawAttribute.Value = entry.Descendants(dataServicesNamespace + "Created").FirstOrDefault().Value;
                                    newversionelement.Attributes.Append(createdRawAttribute);

                                    createdAttribute = newDocument.CreateAttribute("created");
                                    createdAttribute.Value = entry.Descendants(dataServicesNamespace + "Created").FirstOrDefault().Value;
                                    newversionelement.Attributes.Append(createdAttribute);

                                    versionAttribute = newDocument.CreateAttribute("version");
                                    // History labels are used as given, without the @ prefix that
                                    // marks the current version.
                                    versionAttribute.Value = entry.Descendants(dataServicesNamespace + "VersionLabel").FirstOrDefault().Value;
                                    newversionelement.Attributes.Append(versionAttribute);

                                    // Each entry is appended after the current-version element, so
                                    // on the REST path the current version comes first.
                                    newResult.AppendChild(newversionelement);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // The warning carries the full exception text. The SOAP call on the
                            // next line is outside this inner try, so if it fails the outer catch
                            // handles it.
                            Trace.WriteWarning("Failed to get version data using REST call, falling back to versions service." + ex.ToString());
                            versionsElement = (XmlElement)slq.GetVersions(fileName);
                        }
                    }
                    else
                    {
                        versionsElement = (XmlElement)slq.GetVersions(fileName);
                    }
                    return versionsElement;
                }
                // For servers that are not lite, the versions client is built directly on url.
                return (XmlElement)new SPVersions(url).GetVersions(fileName);
            }
            catch(Exception ex)
            {
                // Any failure, including a failed SOAP fallback, is logged and turned into a null
                // return instead of a fault, so callers must handle null.
                Trace.WriteError("Failed to get version data." + ex.ToString());
                return null;
            }
        }
        public XmlElement RestoreVersion(string url, string fileName, string fileVersion)
        {
            try
            {
                if (url.IsLiteServer())
                {
                    // Same lite-server handling as the delete methods: derived web URL and an
                    // encoded file name.
                    var sv = new SPVersions(LiteServerUtils.GetWebUrlFromUrl(url), true);
                    var filename = DMFUtilities.UrlUtility.EncodeUrlComponents(fileName);
                    return (XmlElement)sv.RestoreVersion(filename, fileVersion);
                }
                return (XmlElement)new SPVersions(url).RestoreVersion(fileName, fileVersion);
            }
            catch (System.Web.Services.Protocols.SoapException sex)
            {
                // A SoapException becomes a plain Exception whose message is the inner text of the
                // fault detail. Other exceptions propagate unchanged.
                throw new Exception(sex.Detail.InnerText);
            }
        }
        #endregion // IVersionsService Members
    }
}
