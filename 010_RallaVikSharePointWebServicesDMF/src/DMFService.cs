/*
 * Wraps a SOAP web service at the server's _vti_bin asmx endpoint as a set of typed client calls
 * for SharePoint sites, lists, files, search, taxonomy, records and previews. Most public methods
 * follow one path: they pass their arguments to Logging.writeWebServiceCall, run the matching
 * proxy call as a delegate through the inherited invokeWebMethod, and then test the object that
 * comes back. A value of the expected type is returned, and anything else is cast to string and
 * thrown as the message of a plain Exception; methods returning byte arrays also let null through.
 * The only state the methods share is the inherited proxy, reached through dmfService, and the
 * inherited Timeout, which Move scales up and then restores. A few methods add more: some fall
 * back to an older operation when the server rejects the SOAPAction, one carries an out parameter
 * back in a small holder class, and two send a product code taken from the application's folder
 * name.
 */
using System;
using System.Data;
using System.Xml;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualStudio.Threading;

// mvHelper
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF.DMF;

namespace RallaVik.SharePoint.WebServices.DMF
{
    /// <summary>
    /// Abstract client that fixes the proxy type of the generic base to MessageServiceMOSS and
    /// depends on three inherited members: the service proxy, invokeWebMethod and Timeout.
    /// invokeWebMethod returns object, so every method below either type-tests that object or casts
    /// it directly. A maintainer adding a call should keep both the logging step and the chosen
    /// result-handling style consistent with the method's return type.
    /// </summary>
    public abstract class DMFService : mvSPwebService<MessageServiceMOSS>
    {
        /// <summary>
        /// The base constructor receives serverPath and runs before this body, and the body then
        /// sets serviceRelPath to the service's path under _vti_bin. The endpoint is therefore held
        /// in two pieces, the server path in the base and the relative asmx path here.
        /// </summary>
        public DMFService(String serverPath) : base(serverPath)
        {
            serviceRelPath = "/_vti_bin/lornelorservice.asmx";
        }

        /// <summary>
        /// Behaves like the one-argument constructor and also passes serverPath and creds together
        /// to WindowsAuthentication.SaveCredentials, so the credentials are stored under the same
        /// server path the base was given.
        /// </summary>
        public DMFService(String serverPath, System.Net.ICredentials creds)
            : base(serverPath)
        {
            serviceRelPath = "/_vti_bin/lornelorservice.asmx";

            // By the time this runs the base constructor has finished, so anything the base does
            // during construction happens before these credentials are saved.
            RallaVik.SharePoint.WebServices.Core.WindowsAuthentication.SaveCredentials(serverPath, creds);
        }

        #region DMF Service Calls from 9.3.2.2 onwards

        /// <summary>
        /// Alias for the inherited service proxy. Each lambda below reads this property when
        /// invokeWebMethod runs the delegate, not when the lambda is created, so it always uses the
        /// proxy the base holds at call time.
        /// </summary>
        private MessageServiceMOSS dmfService
        {
            get { return service;  }
        }

        /// <summary>
        /// Forwards the four arguments unchanged. An XmlNode result is returned as is. A string
        /// result becomes the message of a thrown Exception. A null result is not an XmlNode, so it
        /// also throws, with the default Exception message. A result that is neither XmlNode nor
        /// string makes the (string) cast itself throw InvalidCastException.
        /// </summary>
        public XmlNode GetChangesForSite(String siteid, String webid, String serverpath, String token)
        {
            Logging.writeWebServiceCall(siteid, webid, serverpath, token);

            object result = invokeWebMethod(() => dmfService.GetChangesForSite(siteid, webid, serverpath, token));

            if (result is XmlNode)
                return (XmlNode)result;

            // A string here is read as error text sent back in place of data; the same closing
            // line ends most XmlNode, DataSet, bool, int and Guid methods below.
            throw new Exception((string)result);
        }

        /// <summary>
        /// Sends GetProductCode() as an extra sixth argument that the caller does not supply. It is
        /// worked out inside the delegate, from the application's base directory name, each time
        /// the delegate runs, and it is not among the values passed to the log.
        /// </summary>
        public XmlNode GetChangesForSiteCollection(String siteid, String webid, String serverpath, String token, String rootwebtoken)
        {
            Logging.writeWebServiceCall(siteid, webid, serverpath, token, rootwebtoken);

            object result = invokeWebMethod
            (() =>
                dmfService.GetChangesForSiteCollection(siteid, webid, serverpath, token, rootwebtoken, GetProductCode())
            );

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Casts the result straight to String with no type test. A null result passes through as
        /// null, and a non-string result throws InvalidCastException rather than the plain
        /// Exception used by the type-tested methods.
        /// </summary>
        public String GetCachedLists(String Site)
        {
            Logging.writeWebServiceCall(Site);

            return (String)invokeWebMethod(() => dmfService.GetCachedLists(Site));
        }

        /// <summary>
        /// Direct cast to XmlNode. Null passes through to the caller, and a string error result
        /// surfaces as InvalidCastException instead of an Exception carrying its text.
        /// GetListItemFromFileNameWithSchema type-tests its result instead.
        /// </summary>
        public XmlNode GetListItemFromFileName(String filename)
        {
            Logging.writeWebServiceCall(filename);

            return (XmlNode)invokeWebMethod(() => dmfService.GetListItemFromFileName(filename));
        }

        /// <summary>
        /// Direct cast to string[], so a null array is returned as null and a single string result
        /// cannot be cast and throws InvalidCastException.
        /// </summary>
        public string[] GetListChanges(String listurl, String token)
        {
            Logging.writeWebServiceCall(listurl, token);

            return (string[])invokeWebMethod(() => dmfService.GetListChanges(listurl, token));
        }

        /// <summary>
        /// Forwards sThisServer and applies the XmlNode-or-throw test.
        /// </summary>
        public XmlNode GetValidSites(String sThisServer)
        {
            Logging.writeWebServiceCall(sThisServer);

            object result = invokeWebMethod(() => dmfService.GetValidSites(sThisServer));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The password goes to the service unchanged but is given to the log as the literal "***".
        /// The log line therefore keeps the server and user name and leaves the password value out.
        /// Keep that masking in place if arguments are added or reordered.
        /// </summary>
        public XmlNode GetValidSitesWithFormsAuth(String sThisServer, String sUser, String sPassword)
        {
            Logging.writeWebServiceCall(sThisServer, sUser, "***");

            object result = invokeWebMethod(() => dmfService.GetValidSitesWithFormsAuth(sThisServer, sUser, sPassword));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards the instance and entity names and returns the XmlNode, or throws.
        /// </summary>
        public XmlNode AdvancedGetBDCFinders(String sLOBInstanceName, String sEntity)
        {
            Logging.writeWebServiceCall(sLOBInstanceName, sEntity);

            object result = invokeWebMethod(() => dmfService.AdvancedGetBDCFinders(sLOBInstanceName, sEntity));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same five inputs as QueryBDC, sent to the Advanced operation. The result is tested for
        /// DataSet rather than XmlNode, and a string result becomes the Exception message.
        /// </summary>
        public DataSet AdvancedQueryBDC(String sLOBInstanceName, String sEntity, String sQueryString, String sFieldName, String sFinderName)
        {
            Logging.writeWebServiceCall(sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName);

            object result = invokeWebMethod(() => dmfService.AdvancedQueryBDC(sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName));

            if (result is DataSet)
                return (DataSet)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// ItemID travels as an int while the other inputs are strings. The reply is cast directly
        /// to String with no type test.
        /// </summary>
        public String AdvancedUpdateBDCIDProperty(String sThisServer, String SiteURL, String sDocumentLibraryName, int ItemID, String sFieldName, String sID)
        {
            Logging.writeWebServiceCall(sThisServer, SiteURL, sDocumentLibraryName, ItemID, sFieldName, sID);

            return (String)invokeWebMethod(() => dmfService.AdvancedUpdateBDCIDProperty(sThisServer, SiteURL, sDocumentLibraryName, ItemID, sFieldName, sID));
        }

        #endregion 

        #region Recylce Bin Methods
        /// <summary>
        /// No arguments, so the log call records only that the call was made. The result is cast
        /// directly to String.
        /// </summary>
        public String GetPersonalSites()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.GetPersonalSites());
        }

        /// <summary>
        /// pageSize, pagingInfo, orderBy and sortAscending are all strings and reach the service
        /// unparsed. The log call gets no arguments, so only the fact of the call is recorded.
        /// </summary>
        public String GetRecycleBinItems(String url, String pageSize, String pagingInfo, String orderBy, String sortAscending, String view)
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.GetRecycleBinItems(url, pageSize, pagingInfo, orderBy, sortAscending, view));
        }

        /// <summary>
        /// The filePaths array is passed to the service as is. The result is a String, cast without
        /// a type test.
        /// </summary>
        public String RestoreFiles(String url, String[] filePaths)
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.RestoreFiles(url, filePaths));
        }

        /// <summary>
        /// Takes the same paging, ordering and view strings as GetRecycleBinItems alongside the
        /// item ids, and forwards all seven to the service.
        /// </summary>
        public String RestoreRecycleBinItems(String url, String[] itemIds, String pageSize, String pagingInfo, String orderBy, String sortAscending, String view)
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.RestoreRecycleBinItems(url, itemIds, pageSize, pagingInfo, orderBy, sortAscending, view));
        }

        /// <summary>
        /// Mirrors RestoreRecycleBinItems argument for argument, calling the delete operation
        /// instead. The reply is cast directly to String.
        /// </summary>
        public String DeleteRecycleBinItems(String url, String[] itemIds, String pageSize, String pagingInfo, String orderBy, String sortAscending, String view)
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.DeleteRecycleBinItems(url, itemIds, pageSize, pagingInfo, orderBy, sortAscending, view));
        }
        #endregion

        #region Other

        /// <summary>
        /// Takes four identifier strings in site, web, library, folder order and forwards them in
        /// that order.
        /// </summary>
        public XmlNode GetFolder(String siteId, String webId, String libraryId, String folderId)
        {
            Logging.writeWebServiceCall(siteId, webId, libraryId, folderId);

            object result = invokeWebMethod(() => dmfService.GetFolder(siteId, webId, libraryId, folderId));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// sQuery is passed verbatim along with the site and web identifiers, and the result is
        /// tested for XmlNode.
        /// </summary>
        public XmlNode WebQuery(String SiteID, String WebID, String sQuery)
        {
            Logging.writeWebServiceCall(SiteID, WebID, sQuery);

            object result = invokeWebMethod(() => dmfService.WebQuery(SiteID, WebID, sQuery));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// sIncludeDocLibs is a string, not a bool, so whatever text the caller supplies is sent
        /// without conversion.
        /// </summary>
        public XmlNode SiteTreeQuery(String sThisServer, string sQuery, String sIncludeDocLibs)
        {
            Logging.writeWebServiceCall(sThisServer, sQuery, sIncludeDocLibs);

            object result = invokeWebMethod(() => dmfService.SiteTreeQuery(sThisServer, sQuery, sIncludeDocLibs));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same inputs as SiteTreeQuery, sent to the unique-libraries operation.
        /// </summary>
        public XmlNode SiteTreeQueryWithUniqueLibs(String sThisServer, string sQuery, String sIncludeDocLibs)
        {
            Logging.writeWebServiceCall(sThisServer, sQuery, sIncludeDocLibs);

            object result = invokeWebMethod(() => dmfService.SiteTreeQueryWithUniqueLibs(sThisServer, sQuery, sIncludeDocLibs));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Adds an int startrow to the SiteTreeQuery inputs and forwards it unchanged; no range
        /// check is made here.
        /// </summary>
        public XmlNode SiteTreeQueryPaged(String sThisServer, string sQuery, String sIncludeDocLibs, int startrow)
        {
            Logging.writeWebServiceCall(sThisServer, sQuery, sIncludeDocLibs,startrow);

            object result = invokeWebMethod(() => dmfService.SiteTreeQueryPaged(sThisServer, sQuery, sIncludeDocLibs, startrow));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The paged form of SiteTreeQueryWithUniqueLibs, with startrow forwarded as given.
        /// </summary>
        public XmlNode SiteTreeQueryWithUniqueLibsPaged(String sThisServer, string sQuery, String sIncludeDocLibs, int startrow)
        {
            Logging.writeWebServiceCall(sThisServer, sQuery, sIncludeDocLibs, startrow);

            object result = invokeWebMethod(() => dmfService.SiteTreeQueryWithUniqueLibsPaged(sThisServer, sQuery, sIncludeDocLibs, startrow));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Returns the service's String reply via a direct cast.
        /// </summary>
        public String GetAlternateURLList(String siteURL)
        {
            Logging.writeWebServiceCall(siteURL);

            return (String)invokeWebMethod(() => dmfService.GetAlternateURLList(siteURL));
        }

        /// <summary>
        /// sql is forwarded unchanged. The result must be an XmlNode or the method throws.
        /// </summary>
        public XmlNode searchSharePoint(String siteURL, String sql)
        {
            Logging.writeWebServiceCall(siteURL, sql);

            object result = invokeWebMethod(() => dmfService.searchSharePoint(siteURL, sql));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The two bools are turned into text with ToString(), giving "True" or "False". refiners
        /// is lower-cased with ToLower() inside the delegate, so "FileType,Author" is sent as
        /// "filetype,author", while the log receives the original casing. A null refiners throws
        /// NullReferenceException when the delegate runs.
        /// </summary>
        public XmlNode searchSharePointWithRefinersAndSorting(String siteURL, String sql, bool trimDuplicates, bool enableStemming, int start, int count, string refiners, string refinertoken, string sort)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken, sort);

            object result = invokeWebMethod(() => dmfService.searchSharePointWithRefinersAndSorting(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString(), start, count, refiners.ToLower(), refinertoken,sort));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }
        /// <summary>
        /// Identical to searchSharePointWithRefinersAndSorting except for the trailing location
        /// string, which is forwarded unchanged.
        /// </summary>
        public XmlNode searchSharePointWithRefinersAndSortingLocation(String siteURL, String sql, bool trimDuplicates, bool enableStemming, int start, int count, string refiners, string refinertoken, string sort, string location)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken, sort, location);

            object result = invokeWebMethod(() => dmfService.searchSharePointWithRefinersAndSortingLocation(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString(), start, count, refiners.ToLower(), refinertoken, sort, location));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same conversions as the sorting variant: the bools become "True"/"False" and refiners is
        /// lower-cased. There is no sort argument.
        /// </summary>
        public XmlNode searchSharePointWithRefiners(String siteURL, String sql, bool trimDuplicates, bool enableStemming, int start, int count, string refiners,string refinertoken)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming, start, count, refiners, refinertoken);

            object result = invokeWebMethod(() => dmfService.searchSharePointWithRefiners(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString(),start,count,refiners.ToLower(), refinertoken));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The bools are sent as "True"/"False". There are no refiners here, so no lower-casing
        /// happens and a null sort is passed through as null.
        /// </summary>
        public XmlNode searchWithSort(String siteURL, String sql, bool trimDuplicates, bool enableStemming, int start, int count, string sort)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming, start, count, sort);

            object result = invokeWebMethod(() => dmfService.searchWithSort(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString(), start, count, sort));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }
        /// <summary>
        /// searchWithSort plus a location string, forwarded as the last argument.
        /// </summary>
        public XmlNode searchWithSortLocation(String siteURL, String sql, bool trimDuplicates, bool enableStemming, int start, int count, string sort, string location)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming, start, count, sort, location);

            object result = invokeWebMethod(() => dmfService.searchWithSortLocation(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString(), start, count, sort, location));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Calls the proxy's searchSharePoint2Paged (capital P). The bools are converted to
        /// "True"/"False", and start and count go through as ints.
        /// </summary>
        public XmlNode searchSharePoint2paged(String siteURL, String sql, bool trimDuplicates, bool enableStemming, int start,int count)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming,start,count);

            object result = invokeWebMethod(() => dmfService.searchSharePoint2Paged(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString(),start,count));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The unpaged form; only the two bools are converted to text before the call.
        /// </summary>
        public XmlNode searchSharePoint2(String siteURL, String sql, bool trimDuplicates, bool enableStemming)
        {
            Logging.writeWebServiceCall(siteURL, sql, trimDuplicates, enableStemming);

            object result = invokeWebMethod(() => dmfService.searchSharePoint2(siteURL, sql, trimDuplicates.ToString(), enableStemming.ToString()));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// nRowCount is forwarded as an int with no bounds check.
        /// </summary>
        public XmlNode searchSharePointSQL(String siteURL, String sql, int nRowCount)
        {
            Logging.writeWebServiceCall(siteURL, sql, nRowCount);

            object result = invokeWebMethod(() => dmfService.searchSharePointSQL(siteURL, sql, nRowCount));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Keywords and locations are each passed as a single string.
        /// </summary>
        public XmlNode searchSharePointLocations(String siteURL, String sKeywords, String sLocations)
        {
            Logging.writeWebServiceCall(siteURL, sKeywords, sLocations);

            object result = invokeWebMethod(() => dmfService.searchSharePointLocations(siteURL, sKeywords, sLocations));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// nStart and nMaxResults are forwarded as given, with the XmlNode-or-throw result test.
        /// </summary>
        public XmlNode searchSharePointPaged(String siteURL, String sql, int nStart, int nMaxResults)
        {
            Logging.writeWebServiceCall(siteURL, sql, nStart, nMaxResults);

            object result = invokeWebMethod(() => dmfService.searchSharePointPaged(siteURL, sql, nStart, nMaxResults));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Keyword counterpart of searchSharePointPaged, with the same paging integers.
        /// </summary>
        public XmlNode searchSharePointKeyword(String siteURL, String sKeywords, int nStart, int nMaxResults)
        {
            Logging.writeWebServiceCall(siteURL, sKeywords, nStart, nMaxResults);

            object result = invokeWebMethod(() => dmfService.searchSharePointKeyword(siteURL, sKeywords, nStart, nMaxResults));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards ServerURL only and requires an XmlNode back.
        /// </summary>
        public XmlNode GetSiteCollections(string ServerURL)
        {
            Logging.writeWebServiceCall(ServerURL);

            object result = invokeWebMethod(() => dmfService.GetSiteCollections(ServerURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Adds UserID to the GetSiteCollections call.
        /// </summary>
        public XmlNode GetSiteCollectionsWithUserID(string ServerURL, string UserID)
        {
            Logging.writeWebServiceCall(ServerURL, UserID);

            object result = invokeWebMethod(() => dmfService.GetSiteCollectionsWithUserID(ServerURL, UserID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards siteURL and returns the XmlNode reply, or throws.
        /// </summary>
        public XmlNode GetSearchManagedProperties(String siteURL)
        {
            Logging.writeWebServiceCall(siteURL);

            object result = invokeWebMethod(() => dmfService.GetSearchManagedProperties(siteURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards ServerURL and Filter.
        /// </summary>
        public XmlNode GetSiteCollectionFavorites(string ServerURL, string Filter)
        {
            Logging.writeWebServiceCall(ServerURL, Filter);

            object result = invokeWebMethod(() => dmfService.GetSiteCollectionFavorites(ServerURL, Filter));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Byte-array result. It is returned when present, returned as null when the service gives
        /// null, and otherwise the string is thrown as an Exception message.
        /// </summary>
        public byte[] GetSiteCollectionsFilteredCompressed(string ServerURL, string Filter, string UrlFilter)
        {
            Logging.writeWebServiceCall(ServerURL, Filter, UrlFilter);

            object result = invokeWebMethod(() => dmfService.GetSiteCollectionsFilteredCompressed(ServerURL, Filter, UrlFilter));

            if (result is byte[])
                return (byte[])result;
            // Unlike the XmlNode methods, a null result here is handed back instead of thrown, so
            // callers of every byte-array method must check for null.
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same three inputs as GetSiteCollectionsFilteredCompressed, but the result is an XmlNode,
        /// and null throws instead of being returned.
        /// </summary>
        public XmlNode GetSiteCollectionsFiltered(string ServerURL, string Filter, string UrlFilter)
        {
            Logging.writeWebServiceCall(ServerURL, Filter, UrlFilter);

            object result = invokeWebMethod(() => dmfService.GetSiteCollectionsFiltered(ServerURL, Filter, UrlFilter));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards sThisServer and requires an XmlNode.
        /// </summary>
        public XmlNode GetColleagues(String sThisServer)
        {
            Logging.writeWebServiceCall(sThisServer);

            object result = invokeWebMethod(() => dmfService.GetColleagues(sThisServer));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Non-Advanced counterpart of AdvancedQueryBDC with the same five string inputs and the
        /// same DataSet test.
        /// </summary>
        public DataSet QueryBDC(String sLOBInstanceName, String sEntity, String sQueryString, String sFieldName, String sFinderName)
        {
            Logging.writeWebServiceCall(sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName);

            object result = invokeWebMethod(() => dmfService.QueryBDC(sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName));

            if (result is DataSet)
                return (DataSet)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The whole FileData array and the property XmlNode are handed to the log call along with
        /// the other arguments. The Compression flag goes to the service as a bool.
        /// </summary>
        public XmlNode UploadFile(Byte[] FileData, String ListName, XmlNode xmlPropertyUpdates, String FolderURL, String sFileURL, Boolean Compression)
        {
            Logging.writeWebServiceCall(FileData, ListName, xmlPropertyUpdates, FolderURL, sFileURL, Compression);

            object result = invokeWebMethod(() => dmfService.UploadFile(FileData, ListName, xmlPropertyUpdates, FolderURL, sFileURL, Compression));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// checkIn is forwarded as a bool. The property updates travel as the XmlNode the caller
        /// built.
        /// </summary>
        public XmlNode SetFileProperties(String ListName, XmlNode xmlPropertyUpdates, String webID, String itemID, Boolean checkIn)
        {
            Logging.writeWebServiceCall(ListName, xmlPropertyUpdates, webID, itemID, checkIn);

            object result = invokeWebMethod(() => dmfService.SetFileProperties(ListName, xmlPropertyUpdates, webID, itemID, checkIn));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards filepath and casts the reply directly to String.
        /// </summary>
        public String SetEDLSForFile(String filepath)
        {
            Logging.writeWebServiceCall(filepath);

            return (String)invokeWebMethod(() => dmfService.SetEDLSForFile(filepath));
        }

        /// <summary>
        /// The (Int32) cast unboxes the result. A null result throws NullReferenceException and a
        /// string result throws InvalidCastException, so there is no path here that carries the
        /// server's text as a message.
        /// </summary>
        public Int32 GetCultureID(String webUrl)
        {
            Logging.writeWebServiceCall(webUrl);

            return (Int32)invokeWebMethod(() => dmfService.GetCultureID());
        }

        /// <summary>
        /// Same unboxing behaviour as GetCultureID, with webUrl passed on to the service.
        /// </summary>
        public int GetWebCultureID(string webUrl)
        {
            Logging.writeWebServiceCall(webUrl);

            return (int)invokeWebMethod(() => dmfService.GetWebCultureID(webUrl));
        }

        /// <summary>
        /// The Advanced form minus sThisServer. The remaining five values are forwarded in the same
        /// order.
        /// </summary>
        public String UpdateBDCIDProperty(String SiteURL, String sDocumentLibraryName, int ItemID, String sFieldName, String sID)
        {
            Logging.writeWebServiceCall(SiteURL, sDocumentLibraryName, ItemID, sFieldName, sID);

            return (String)invokeWebMethod(() => dmfService.UpdateBDCIDProperty(SiteURL, sDocumentLibraryName, ItemID, sFieldName, sID));
        }

        /// <summary>
        /// Non-Advanced counterpart of AdvancedGetBDCFinders.
        /// </summary>
        public XmlNode GetBDCFinders(String sLOBInstanceName, String sEntity)
        {
            Logging.writeWebServiceCall(sLOBInstanceName, sEntity);

            object result = invokeWebMethod(() => dmfService.GetBDCFinders(sLOBInstanceName, sEntity));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards the site, web and server identifiers and requires an XmlNode back.
        /// </summary>
        public XmlNode GetChildrenOfCurrentWebFromSiteMap(String SiteID, String WebID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL);

            object result = invokeWebMethod(() => dmfService.GetChildrenOfCurrentWebFromSiteMap(SiteID, WebID, ServerURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// All finder filters and their values travel in one string, sFinderFiltersWithValues. The
        /// result is tested for DataSet.
        /// </summary>
        public DataSet QueryBDCMultipleFilters(string sLOBInstanceName, string sEntity, string sFinderFiltersWithValues)
        {
            Logging.writeWebServiceCall(sLOBInstanceName, sEntity, sFinderFiltersWithValues);

            object result = invokeWebMethod(() => dmfService.QueryBDCMultipleFilters(sLOBInstanceName, sEntity, sFinderFiltersWithValues));

            if (result is DataSet)
                return (DataSet)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments. The result is tested for XmlNode.
        /// </summary>
        public XmlNode GetSearchMasks()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.GetSearchMasks()); ;

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards maskName and requires an XmlNode back.
        /// </summary>
        public XmlNode GetSearchMaskByName(String maskName)
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.GetSearchMaskByName(maskName));
            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Calls the proxy's GetListItemsFromFileNames with the array, so the public name and the
        /// service name differ.
        /// </summary>
        public XmlNode GetListItemsFromPath(String[] sFileNames)
        {
            Logging.writeWebServiceCall(sFileNames);

            object result = invokeWebMethod(() => dmfService.GetListItemsFromFileNames(sFileNames));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Sends the whole URL array in one request and expects one XmlNode for the batch.
        /// </summary>
        public XmlNode GetBulkVersions(String[] sFileUrls)
        {
            Logging.writeWebServiceCall(sFileUrls);

            object result = invokeWebMethod(() => dmfService.GetBulkVersions(sFileUrls));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Type-tests the result, unlike GetListItemFromFileName, so an error string here becomes
        /// an Exception message.
        /// </summary>
        public XmlNode GetListItemFromFileNameWithSchema(String sFileName)
        {
            Logging.writeWebServiceCall(sFileName);

            object result = invokeWebMethod(() => dmfService.GetListItemFromFileNameWithSchema(sFileName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Both the library path and the item id travel as strings.
        /// </summary>
        public XmlNode GetListItemFromIDWithSchema(String librarypath, String id)
        {
            Logging.writeWebServiceCall(librarypath, id);

            object result = invokeWebMethod(() => dmfService.GetListItemFromIDWithSchema(librarypath, id));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Looks up by web id, library name and unique id, all strings.
        /// </summary>
        public XmlNode GetListItem(String sWebID, String sDocumentLibraryName, String sUniqueID)
        {
            Logging.writeWebServiceCall(sWebID, sDocumentLibraryName, sUniqueID);

            object result = invokeWebMethod(() => dmfService.GetListItem(sWebID, sDocumentLibraryName, sUniqueID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Like GetListItem but keyed by sID.
        /// </summary>
        public XmlNode GetListItemByID(String sWebID, String sDocumentLibraryName, String sID)
        {
            Logging.writeWebServiceCall(sWebID, sDocumentLibraryName, sID);

            object result = invokeWebMethod(() => dmfService.GetListItemByID(sWebID, sDocumentLibraryName, sID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments, XmlNode or throw.
        /// </summary>
        public XmlNode GetSavedSearches()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.GetSavedSearches());

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// contentClassFiltersCsv is passed as one comma-separated string, not split here.
        /// </summary>
        public XmlNode GetChildrenOfCurrentWebFiltered(String SiteID, String WebID, String ServerURL, String FilterText, String UrlFilter, String contentClassFiltersCsv)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL, FilterText, UrlFilter, contentClassFiltersCsv);

            object result = invokeWebMethod(() => dmfService.GetChildrenOfCurrentWebFiltered(SiteID, WebID, ServerURL, FilterText, UrlFilter, contentClassFiltersCsv));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// LastChangeToken is forwarded as given. How the token is produced and consumed is left to
        /// the caller and the service.
        /// </summary>
        public XmlNode GetWebChanges(String SiteID, String WebID, String ServerURL, String LastChangeToken)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL, LastChangeToken);

            object result = invokeWebMethod(() => dmfService.GetWebChanges(SiteID, WebID, ServerURL, LastChangeToken));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }


        /// <summary>
        /// The checkChildren bool is forwarded along with the list id and folder url.
        /// </summary>
        public XmlNode GetFolderChangesForChildren(String SiteID, String WebID, String listid, String ServerURL, String LastChangeToken, String folderurl, Boolean checkChildren)
        {
            Logging.writeWebServiceCall(SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl, checkChildren);

            object result = invokeWebMethod(() => dmfService.GetFolderChangesForChildren(SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl, checkChildren));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The same inputs as GetFolderChangesForChildren without checkChildren, sent to the
        /// folder-only operation.
        /// </summary>
        public XmlNode GetFolderChangesForFolder(String SiteID, String WebID, String listid, String ServerURL, String LastChangeToken, String folderurl)
        {
            Logging.writeWebServiceCall(SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl);

            object result = invokeWebMethod(() => dmfService.GetFolderChangesForFolder(SiteID, WebID, listid, ServerURL, LastChangeToken, folderurl));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The boxed result is tested for bool. A null result is not a bool, so it throws with the
        /// default Exception message instead of reading as false.
        /// </summary>
        public Boolean CreateFolder(String SiteID, String WebID, String DocumentLibraryID, String FolderName)
        {
            Logging.writeWebServiceCall(SiteID, WebID, DocumentLibraryID, FolderName);

            object result = invokeWebMethod(() => dmfService.CreateFolder(SiteID, WebID, DocumentLibraryID, FolderName));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Like CreateFolder but with FolderGUID naming the parent folder inside the library.
        /// </summary>
        public Boolean CreateInnerFolder(String SiteID, String WebID, String DocumentLibraryID, String FolderGUID, String FolderName)
        {
            Logging.writeWebServiceCall(SiteID, WebID, DocumentLibraryID, FolderGUID, FolderName);

            object result = invokeWebMethod(() => dmfService.CreateInnerFolder(SiteID, WebID, DocumentLibraryID, FolderGUID, FolderName));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Adds UserID to the child-web query.
        /// </summary>
        public XmlNode GetChildrenOfCurrentWebWithUserID(String SiteID, String WebID, String ServerURL, String UserID)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL, UserID);

            object result = invokeWebMethod(() => dmfService.GetChildrenOfCurrentWebWithUserID(SiteID, WebID, ServerURL, UserID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// bool test as in CreateFolder: only a real bool is returned, and anything else throws.
        /// </summary>
        public bool ImportFile(String WebUrl, String ListName, String sPath, String FileName)
        {
            Logging.writeWebServiceCall(WebUrl, ListName, sPath, FileName);

            object result = invokeWebMethod(() => dmfService.ImportFile(WebUrl, ListName, sPath, FileName));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Runs under the current Timeout unchanged; only Move scales the timeout.
        /// </summary>
        public Boolean MoveFileWithVersions(String SourceWebURL, String DestinationWebURL, String srcDocLib, String destDocLib, String sFileURL)
        {
            Logging.writeWebServiceCall(SourceWebURL, DestinationWebURL, srcDocLib, destDocLib, sFileURL);

            object result = invokeWebMethod(() => dmfService.MoveFileWithVersions(SourceWebURL, DestinationWebURL, srcDocLib, destDocLib, sFileURL));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards UserName and casts the reply directly to String.
        /// </summary>
        public String GetEmailFromExchange(String UserName)
        {
            Logging.writeWebServiceCall(UserName);

            return (String)invokeWebMethod(() => dmfService.GetEmailFromExchange(UserName));
        }

        /// <summary>
        /// Adds sLDAPPath as a second string argument to the same lookup.
        /// </summary>
        public String GetEmailFromExchangeWithDomain(String UserName, String sLDAPPath)
        {
            Logging.writeWebServiceCall(UserName, sLDAPPath);

            return (String)invokeWebMethod(() => dmfService.GetEmailFromExchangeWithDomain(UserName, sLDAPPath));
        }

        /// <summary>
        /// The count comes back as a String, not a number, and is returned without parsing.
        /// </summary>
        public String GetSiteCollectionsCount(String ServerURL)
        {
            Logging.writeWebServiceCall(ServerURL);

            return (String)invokeWebMethod(() => dmfService.GetSiteCollectionsCount(ServerURL));
        }

        /// <summary>
        /// No arguments. The String reply is returned via a direct cast.
        /// </summary>
        public String GetUserForContext()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.GetUserForContext());
        }

        /// <summary>
        /// No arguments, String reply.
        /// </summary>
        public String GetCustomSearchPage()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.GetCustomSearchPage());
        }

        /// <summary>
        /// The bytes are passed exactly as given, and nothing in this method compresses them, so
        /// the caller must supply data already in the form the service expects. Unlike UploadFile,
        /// the target folder is named by FolderGUID and there is no compression flag.
        /// </summary>
        public XmlNode UploadFileCompressed(Byte[] CompressedFileData, String ListName, XmlNode xmlPropertyUpdates, String FolderGUID, String sFileURL)
        {
            Logging.writeWebServiceCall(CompressedFileData, ListName, xmlPropertyUpdates, FolderGUID, sFileURL);

            object result = invokeWebMethod(() => dmfService.UploadFileCompressed(CompressedFileData, ListName, xmlPropertyUpdates, FolderGUID, sFileURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Derives a product code from the name of the last folder in the application's base
        /// directory. Two names are translated to fixed codes, and any other name is returned
        /// unchanged, so a base directory ending in "Output" yields "DMF" while one ending in
        /// "Tools" yields "Tools".
        /// </summary>
        private String GetProductCode()
        {
            string path = AppDomain.CurrentDomain.BaseDirectory;

            // DirectoryInfo is used only to take the folder name from the path. Nothing is read
            // from disk here.
            DirectoryInfo info = new DirectoryInfo(path);

            string dirName = info.Name;
            // The comparison is an exact, case-sensitive string match, so "output" would not map
            // to "DMF" and would be returned as "output".
            switch (dirName)
            {
                case "Adobe Plug-in":
                    return "PDFSave";
                case "Output":
                    return "DMF";
                default:
                    return dirName;
            }
        }

        /// <summary>
        /// DebuggerStepThrough makes the debugger step over this method's body. The product code
        /// sent to the service comes from GetProductCode at the moment the delegate runs.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        public XmlNode GetServerConfig()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.GetServerConfig(GetProductCode()));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Returns the service's bool for the web, list and field GUID, or throws when the result
        /// is not a bool.
        /// </summary>
        public bool UserHasGroupViewRightsForPeopleField(String WebUrl, String ListName, String sFieldGUID)
        {
            Logging.writeWebServiceCall(WebUrl, ListName, sFieldGUID);

            object result = invokeWebMethod(() => dmfService.UserHasGroupViewRightsForPeopleField(WebUrl, ListName, sFieldGUID));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards WebUrl, the group name and Filter.
        /// </summary>
        public XmlNode FindUsersByGroupName(String WebUrl, String sGroup, String Filter)
        {
            Logging.writeWebServiceCall(WebUrl, sGroup, Filter);

            object result = invokeWebMethod(() => dmfService.FindUsersByGroupName(WebUrl, sGroup, Filter));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }


        /// <summary>
        /// SpPrincipalType is forwarded as a raw int, so its meaning is fixed by the service.
        /// </summary>
        public XmlNode FindUsersByGroupID2(String WebUrl, String sGroupID, String Filter, int SpPrincipalType)
        {
            Logging.writeWebServiceCall(WebUrl, sGroupID, Filter, SpPrincipalType);

            object result = invokeWebMethod(() => dmfService.FindUsersByGroupID2(WebUrl, sGroupID, Filter, SpPrincipalType));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards WebUrl and Filter and requires an XmlNode.
        /// </summary>
        public XmlNode FindUsersAndGroups(String WebUrl, String Filter)
        {
            Logging.writeWebServiceCall(WebUrl, Filter);

            object result = invokeWebMethod(() => dmfService.FindUsersAndGroups(WebUrl, Filter));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Returns the service's bool, and throws on any other result, including null.
        /// </summary>
        public bool IsFarmLicensed(String sFarmID, String sContext, XmlNode xmlReason)
        {
            Logging.writeWebServiceCall(sFarmID, sContext, xmlReason);

            object result = invokeWebMethod(() => dmfService.IsFarmLicensed(sFarmID, sContext, out xmlReason));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments, XmlNode or throw.
        /// </summary>
        public XmlNode CheckLicencesForFarm()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.CheckLicencesForFarm());

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The caller supplies productCode explicitly here. GetServerConfig instead derives it from
        /// the application folder.
        /// </summary>
        public XmlNode GetFarmLicence(String productCode)
        {
            Logging.writeWebServiceCall(productCode);

            object result = invokeWebMethod(() => dmfService.GetFarmLicence(productCode));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments, String reply via a direct cast.
        /// </summary>
        public String DMFCheckAuthentication()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.DMFCheckAuthentication());
        }

        /// <summary>
        /// Forwards sThisServer and requires an XmlNode.
        /// </summary>
        public XmlNode GetValidSitesStructured(String sThisServer)
        {
            Logging.writeWebServiceCall(sThisServer);

            object result = invokeWebMethod(() => dmfService.GetValidSitesStructured(sThisServer));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Keyed by SiteID and ServerURL.
        /// </summary>
        public XmlNode GetValidSitesGUID(String SiteID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, ServerURL);

            object result = invokeWebMethod(() => dmfService.GetValidSitesGUID(SiteID, ServerURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same inputs as GetValidSitesGUID, sent to the current-site operation.
        /// </summary>
        public XmlNode GetValidSitesGUIDFromCurrentSite(String SiteID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, ServerURL);

            object result = invokeWebMethod(() => dmfService.GetValidSitesGUIDFromCurrentSite(SiteID, ServerURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards Site only.
        /// </summary>
        public XmlNode AdvancedGetDocLibsNFoldersInTree(String Site)
        {
            Logging.writeWebServiceCall(Site);

            object result = invokeWebMethod(() => dmfService.AdvancedGetDocLibsNFoldersInTree(Site));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Flat counterpart of AdvancedGetDocLibsNFoldersInTree with the same single argument.
        /// </summary>
        public XmlNode AdvancedGetDocLibsNFolders(String Site)
        {
            Logging.writeWebServiceCall(Site);

            object result = invokeWebMethod(() => dmfService.AdvancedGetDocLibsNFolders(Site));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards Site and requires an XmlNode.
        /// </summary>
        public XmlNode GetDocumentLibrariesAndFolders(String Site)
        {
            Logging.writeWebServiceCall(Site);

            object result = invokeWebMethod(() => dmfService.GetDocumentLibrariesAndFolders(Site));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Extension is passed as one string, and any filtering it implies happens on the service
        /// side.
        /// </summary>
        public XmlNode GetFilesInFolder(String Site, String FolderName, String Extension)
        {
            Logging.writeWebServiceCall(Site, FolderName, Extension);

            object result = invokeWebMethod(() => dmfService.GetFilesInFolder(Site, FolderName, Extension));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards site, list name and content type.
        /// </summary>
        public XmlNode ContentTypeFields(String Site, String ListsName, String ContentType)
        {
            Logging.writeWebServiceCall(Site, ListsName, ContentType);

            object result = invokeWebMethod(() => dmfService.ContentTypeFields(Site, ListsName, ContentType));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Content types for one folder, identified by FolderGUID within ListsName.
        /// </summary>
        public XmlNode GetContentTypesForFolder(String Site, String ListsName, String FolderGUID)
        {
            Logging.writeWebServiceCall(Site, ListsName, FolderGUID);

            object result = invokeWebMethod(() => dmfService.GetContentTypesForFolder(Site, ListsName, FolderGUID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// showHidden stays a bool here, unlike the search methods, which turn their bools into
        /// text.
        /// </summary>
        public XmlNode GetAllContentTypes(String Site, String ListsName, bool showHidden)
        {
            Logging.writeWebServiceCall(Site, ListsName, showHidden);

            object result = invokeWebMethod(() => dmfService.GetAllContentTypes(Site, ListsName, showHidden));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards Site and ListsName.
        /// </summary>
        public XmlNode GetContentTypes(String Site, String ListsName)
        {
            Logging.writeWebServiceCall(Site, ListsName);

            object result = invokeWebMethod(() => dmfService.GetContentTypes(Site, ListsName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Direct cast to XmlNode with no type test. Null passes through, and a string error
        /// becomes InvalidCastException.
        /// </summary>
        public XmlNode GetContentTypesByUrl(String Site, String ListUrl)
        {
            Logging.writeWebServiceCall(Site, ListUrl);

            return (XmlNode)invokeWebMethod(() => dmfService.GetContentTypesByUrl(Site, ListUrl));
        }

        /// <summary>
        /// Direct cast as in GetContentTypesByUrl.
        /// </summary>
        public XmlNode GetViews(String Site, String ListsName)
        {
            Logging.writeWebServiceCall(Site, ListsName);

            return (XmlNode)invokeWebMethod(() => dmfService.GetViews(Site, ListsName));
        }

        /// <summary>
        /// StartRow-style paging is not used here. Paging travels in the pageSize and pagingInfo
        /// strings, and showSubFolders is text rather than a bool.
        /// </summary>
        public String GetItemsWithGroupBySupport(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterColumn, String filterValue, String viewName, String showSubFolders)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders);
            // These locals fix the extra arguments the group-by operation takes and the caller
            // cannot set. Three of the flags are false, calEvents is true, the two filter strings
            // are null and returnCount is 0.
            Boolean getListItemAsStringNestedRecurrent = false;
            Boolean getItem = false;
            Boolean getProperties = false;
            Boolean calEvents = true;
            String idFilters = null;
            Int32 returnCount = 0;
            Boolean blnIncludeSchema = false;
            String keyFilters = null;
            // The fallback lives inside the delegate, so from invokeWebMethod's side the newer
            // call and its fallback form one call.
            return (String)invokeWebMethod(() =>
            {
                try
                {
                    return dmfService.GetItemsWithGroupBySupport(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, getListItemAsStringNestedRecurrent, getItem, getProperties, calEvents, idFilters, returnCount, blnIncludeSchema, keyFilters);
                }
                catch (Exception ex)
                {
                    //this is a compatibility job, there could be, and probably is a better way of working this out, but we will start with the simple option
                    //we do know that browsers dont know how to deal with this, so we need to fail back, but not before loosing some functionality
                    if (ex.Message.ToLowerInvariant().Contains("server did not recognize the value of http header soapaction"))
                    {
                        // The fallback passes only the ten caller arguments to GetItems. The fixed
                        // flags and the group-by handling are dropped, so the reply may lack
                        // group-by data.
                        return dmfService.GetItems(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders);
                    }
                    // Any other failure is rethrown with throw; so the original stack trace is
                    // kept.
                    throw;
                }
            });
        }

        /// <summary>
        /// Same as GetItemsWithGroupBySupport with filterTermId and termSetId added. The fallback
        /// to GetItems drops those two as well as the fixed flags.
        /// </summary>
        public String GetItemsWithGroupByMetadataSupport(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterColumn, String filterValue, String viewName, String showSubFolders, String filterTermId, String termSetId)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, filterTermId, termSetId);
            Boolean getListItemAsStringNestedRecurrent = false;
            Boolean getItem = false;
            Boolean getProperties = false;
            Boolean calEvents = true;
            String idFilters = null;
            Int32 returnCount = 0;
            Boolean blnIncludeSchema = false;
            String keyFilters = null;
            return (String)invokeWebMethod(() =>
            {
                try
                {
                    return dmfService.GetItemsWithGroupByMetadataSupport(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, getListItemAsStringNestedRecurrent, getItem, getProperties, calEvents, idFilters, returnCount, blnIncludeSchema, keyFilters, filterTermId, termSetId);
                }
                catch (Exception ex)
                {
                    //this is a compatibility job, there could be, and probably is a better way of working this out, but we will start with the simple option
                    //we do know that browsers dont know how to deal with this, so we need to fail back, but not before loosing some functionality
                    if (ex.Message.ToLowerInvariant().Contains("server did not recognize the value of http header soapaction"))
                    {
                        // The fallback ignores filterTermId and termSetId, so a metadata-filtered
                        // request falls back to an unfiltered item list.
                        return dmfService.GetItems(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders);
                    }
                    throw;
                }
            });
        }

        /// <summary>
        /// StartRow is a long and ReturnRows a UInt32, so a negative row count cannot be passed.
        /// All other paging and filter values are strings.
        /// </summary>
        public String GetFiles(String Url, String Extension, long StartRow, UInt32 ReturnRows, String OrderBy, String AscDesc, String FilterColumn, String FilterValue, String sViewName, String sPagingInfo)
        {
            Logging.writeWebServiceCall(Url, Extension, StartRow, ReturnRows, OrderBy, AscDesc, FilterColumn, FilterValue, sViewName, sPagingInfo);

            return (String)invokeWebMethod(() => dmfService.GetFiles(Url, Extension, StartRow, ReturnRows, OrderBy, AscDesc, FilterColumn, FilterValue, sViewName, sPagingInfo));
        }

        /// <summary>
        /// The folder-scoped form of GetFiles, adding Site, DocLib, FolderName and sList to the
        /// same paging and filter inputs.
        /// </summary>
        public String GetFilesInFolderWithView(String Site, String DocLib, String Extension, long StartRow, UInt32 ReturnRows, String OrderBy, String AscDesc, String FilterColumn, String FilterValue, String sViewName, String FolderName, String sPagingInfo, String sList)
        {
            Logging.writeWebServiceCall(Site, DocLib, Extension, StartRow, ReturnRows, OrderBy, AscDesc, FilterColumn, FilterValue, sViewName, FolderName, sPagingInfo, sList);

            return (String)invokeWebMethod(() => dmfService.GetFilesInFolderWithView(Site, DocLib, Extension, StartRow, ReturnRows, OrderBy, AscDesc, FilterColumn, FilterValue, sViewName, FolderName, sPagingInfo, sList));
        }

        /// <summary>
        /// Direct cast to XmlNode without a type test.
        /// </summary>
        public XmlNode GetListNameFromURL(String Url)
        {
            Logging.writeWebServiceCall(Url);

            return (XmlNode)invokeWebMethod(() => dmfService.GetListNameFromURL(Url));
        }

        /// <summary>
        /// Type-tested XmlNode result, unlike GetListNameFromURL.
        /// </summary>
        public XmlNode GetListViewsFromURL(String Url)
        {
            Logging.writeWebServiceCall(Url);

            object result = invokeWebMethod(() => dmfService.GetListViewsFromURL(Url));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// groupByNames, groupByCurrentPage and movePrevious drive group-by paging. There is no
        /// SOAPAction fallback here, so a server lacking this operation throws.
        /// </summary>
        public String GetItemsByGroupByName(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterColumn, String filterValue, String viewName, String showSubFolders, String[] groupByNames, Int32 groupByCurrentPage, Boolean movePrevious)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNames, groupByCurrentPage, movePrevious);

            return (String)invokeWebMethod(() => dmfService.GetItemsByGroupByName(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNames, groupByCurrentPage, movePrevious));
        }

        /// <summary>
        /// Metadata-filter form of GetItemsByGroupByName, with filterTermId and termSetId appended.
        /// There is no fallback.
        /// </summary>
        public String GetItemsByGroupByAndMetadataFilter(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterColumn, String filterValue, String viewName, String showSubFolders, String[] groupByNames, Int32 groupByCurrentPage, Boolean movePrevious, String filterTermId, String termSetId)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNames, groupByCurrentPage, movePrevious, filterTermId, termSetId);

            return (String)invokeWebMethod(() => dmfService.GetItemsByGroupByAndMetadataFilter(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNames, groupByCurrentPage, movePrevious, filterTermId, termSetId));
        }

        /// <summary>
        /// Group-by names come in as one XML string, groupByNamesXml, rather than an array.
        /// Otherwise the method follows the fallback pattern of GetItemsWithGroupBySupport.
        /// </summary>
        public String GetItemsAndGroupByDetails(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterColumn, String filterValue, String viewName, String showSubFolders, String filterTermId, String termSetId, String groupByNamesXml, Int32 groupByCurrentPage, Boolean movePrevious)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, groupByNamesXml, filterTermId, termSetId, groupByCurrentPage, movePrevious);

            // Only these four fixed flags are used here. The id filters, return count and schema
            // flag of the other group-by calls do not appear in this operation's argument list.
            Boolean getListItemAsStringNestedRecurrent = false;
            Boolean getItem = false;
            Boolean getProperties = false;
            Boolean calEvents = true;

            return (String)invokeWebMethod(() =>
            {
                try
                {
                    // null is passed in the argument slot between movePrevious and filterTermId.
                    return dmfService.GetItemsAndGroupByDetails(url, fileTypes, pageSize, pagingInfo,orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, getListItemAsStringNestedRecurrent, getItem, getProperties, calEvents, groupByNamesXml, groupByCurrentPage, movePrevious, null, filterTermId, termSetId);
                }
                catch (Exception ex)
                {
                    //this is a compatibility job, there could be, and probably is a better way of working this out, but we will start with the simple option
                    //we do know that browsers dont know how to deal with this, so we need to fail back, but not before loosing some functionality
                    if (ex.Message.ToLowerInvariant().Contains("server did not recognize the value of http header soapaction"))
                    {
                        // The fallback returns a plain GetItems result without group-by details or
                        // the term filter.
                        return dmfService.GetItems(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders);
                    }
                    throw;
                }
            });
        }

        /// <summary>
        /// changeIds is an array of change identifiers that selects items alongside the usual
        /// paging and filter strings.
        /// </summary>
        public String GetItemsByChangeIds(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterColumn, String filterValue, String viewName, String showSubFolders, String[] changeIds)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, changeIds);

            return (String)invokeWebMethod(() => dmfService.GetItemsByChangeIds(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterColumn, filterValue, viewName, showSubFolders, changeIds));
        }

        /// <summary>
        /// Forwards Url and LibraryName and requires an XmlNode.
        /// </summary>
        public XmlNode GetListViews(String Url, String LibraryName)
        {
            Logging.writeWebServiceCall(Url, LibraryName);

            object result = invokeWebMethod(() => dmfService.GetListViews(Url, LibraryName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// String reply via a direct cast.
        /// </summary>
        public String GetDocumentInfoFromFileName(String FileName)
        {
            Logging.writeWebServiceCall(FileName);

            return (String)invokeWebMethod(() => dmfService.GetDocumentInfoFromFileName(FileName));
        }

        /// <summary>
        /// Batch form of GetDocumentInfoFromFileName. The array goes in one request, and the reply
        /// is type-tested as an XmlNode rather than cast to String.
        /// </summary>
        public XmlNode GetDocumentInfosFromFileNames(String[] FileNames)
        {
            Logging.writeWebServiceCall(FileNames);

            object result = invokeWebMethod(() => dmfService.GetDocumentInfosFromFileNames(FileNames));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The file is named by site, folder and leaf name. The String reply is returned via a
        /// direct cast.
        /// </summary>
        public String GetDocumentInfo(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            return (String)invokeWebMethod(() => dmfService.GetDocumentInfo(Site, FolderName, Leaf));
        }

        /// <summary>
        /// Byte-array result. Null is returned as null and a string is thrown as the message.
        /// </summary>
        public byte[] GetFile(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetFile(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Calls the proxy's GetVersionFromFileName. The version label is forwarded as a string.
        /// </summary>
        public byte[] GetVersionFromFilePath(String filePath, string version)
        {
            Logging.writeWebServiceCall(filePath, version);
            object result = invokeWebMethod(() => dmfService.GetVersionFromFileName(filePath, version));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Calls the proxy's GetFileFromFileName with the full path, whereas GetFile splits the
        /// path into site, folder and leaf.
        /// </summary>
        public byte[] GetFileFromFilePath(String filePath)
        {
            Logging.writeWebServiceCall(filePath);

            object result = invokeWebMethod(() => dmfService.GetFileFromFileName(filePath));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Returns the service's String reply via a direct cast.
        /// </summary>
        public String CheckOut(String URL)
        {
            Logging.writeWebServiceCall(URL);

            return (String)invokeWebMethod(() => dmfService.CheckOut(URL));
        }

        /// <summary>
        /// Checks out by document id instead of URL.
        /// </summary>
        public String CheckOutWithDocId(String documentid)
        {
            Logging.writeWebServiceCall(documentid);

            return (String)invokeWebMethod(() => dmfService.CheckOutWithDocId(documentid));
        }

        /// <summary>
        /// Resolves a document id to its URL, returned as a String.
        /// </summary>
        public String GetUrlFromDocId(String documentid)
        {
            Logging.writeWebServiceCall(documentid);

            return (String)invokeWebMethod(() => dmfService.GetUrlFromDocId(documentid));
        }

        /// <summary>
        /// Two-argument check-in. The overload below adds a check-in type.
        /// </summary>
        public String CheckIn(String URL, String Comment)
        {
            Logging.writeWebServiceCall(URL, Comment);

            return (String)invokeWebMethod(() => dmfService.CheckIn(URL, Comment));
        }

        /// <summary>
        /// Routes to the proxy's CheckIn2. checkInType is a raw Int32 whose values are defined by
        /// the service.
        /// </summary>
        public String CheckIn(String URL, String Comment, Int32 checkInType)
        {
            Logging.writeWebServiceCall(URL, Comment, checkInType);

            return (String)invokeWebMethod(() => dmfService.CheckIn2(URL, Comment, checkInType));
        }

        /// <summary>
        /// Forwards URL and Comment and returns the String reply.
        /// </summary>
        public String DiscardCheckOut(String URL, String Comment)
        {
            Logging.writeWebServiceCall(URL, Comment);

            return (String)invokeWebMethod(() => dmfService.DiscardCheckOut(URL, Comment));
        }

        /// <summary>
        /// Sends all items in one request and returns the reply as a String.
        /// </summary>
        public String GetBulkSuggestedTrackingLocations(String[] items)
        {
            Logging.writeWebServiceCall(items);

            return (String)invokeWebMethod(() => dmfService.GetBulkSuggestedTrackingLocations(items));
        }

        /// <summary>
        /// The tag is sent as an XML string built by the caller.
        /// </summary>
        public String AddTrackingTag(String trackingTagXML)
        {
            Logging.writeWebServiceCall(trackingTagXML);

            return (String)invokeWebMethod(() => dmfService.AddTrackingTag(trackingTagXML));
        }

        /// <summary>
        /// bool test: only a real bool is returned, and null or a string throws.
        /// </summary>
        public Boolean DeleteTrackingTag(String tagId)
        {
            Logging.writeWebServiceCall(tagId);

            object result = invokeWebMethod(() => dmfService.DeleteTrackingTag(tagId));

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// itemsXml is forwarded as one string.
        /// </summary>
        public String GetSuggestedLocations(String itemsXml)
        {
            Logging.writeWebServiceCall(itemsXml);

            return (String)invokeWebMethod(() => dmfService.GetSuggestedLocations(itemsXml));
        }

        /// <summary>
        /// itemsXml is forwarded unchanged and the reply is cast to String.
        /// </summary>
        public String CreateEmailTag(String itemsXml)
        {
            Logging.writeWebServiceCall(itemsXml);

            return (String)invokeWebMethod(() => dmfService.CreateEmailTag(itemsXml));
        }

        /// <summary>
        /// Counterpart of CreateEmailTag with the same single XML string.
        /// </summary>
        public String DeleteEmailTag(String itemsXml)
        {
            Logging.writeWebServiceCall(itemsXml);

            return (String)invokeWebMethod(() => dmfService.DeleteEmailTag(itemsXml));
        }

        /// <summary>
        /// Forwards Site and requires an XmlNode.
        /// </summary>
        public XmlNode GetValidDocLibTemplates(String Site)
        {
            Logging.writeWebServiceCall(Site);

            object result = invokeWebMethod(() => dmfService.GetValidDocLibTemplates(Site));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Four strings are forwarded and the String reply is returned via a direct cast.
        /// </summary>
        public String DMFCustomAddDocLib(String Site, String DocLibName, String DocLibDescr, String CustomTemplateTemplate)
        {
            Logging.writeWebServiceCall(Site, DocLibName, DocLibDescr, CustomTemplateTemplate);

            return (String)invokeWebMethod(() => dmfService.DMFCustomAddDocLib(Site, DocLibName, DocLibDescr, CustomTemplateTemplate));
        }

        /// <summary>
        /// Adds the AddToQuickLaunch bool to the DMFCustomAddDocLib inputs.
        /// </summary>
        public String DMFCustomAddDocLibWithQuickLaunch(String Site, String DocLibName, String DocLibDescr, String CustomTemplateTemplate, bool AddToQuickLaunch)
        {
            Logging.writeWebServiceCall(Site, DocLibName, DocLibDescr, CustomTemplateTemplate, AddToQuickLaunch);

            return (String)invokeWebMethod(() => dmfService.DMFCustomAddDocLibWithQuickLaunch(Site, DocLibName, DocLibDescr, CustomTemplateTemplate, AddToQuickLaunch));
        }

        /// <summary>
        /// OverWrite is forwarded as a bool. Copy runs under the current Timeout, unlike Move.
        /// </summary>
        public String Copy(String SourceWeb, String SourceDocLib, String SourceFile, String DestinationWeb, String DestinationDocLib, String DestinationFile, Boolean OverWrite)
        {
            Logging.writeWebServiceCall(SourceWeb, SourceDocLib, SourceFile, DestinationWeb, DestinationDocLib, DestinationFile, OverWrite);

            return (String)invokeWebMethod(() => dmfService.Copy(SourceWeb, SourceDocLib, SourceFile, DestinationWeb, DestinationDocLib, DestinationFile, OverWrite));
        }

        /// <summary>
        /// Temporarily multiplies the inherited Timeout by six for this one call and restores it
        /// afterwards whether the call succeeds or fails. With a Timeout of 100, the call runs with
        /// 600 and the property reads 100 again on return. PropertyXml is not logged.
        /// </summary>
        public String Move(String SourceWeb, String SourceDocLib, String SourceFile, String DestinationWeb, String DestinationDocLib, String DestinationFile, Boolean OverWrite,String PropertyXml)
        {
            string result = null;


            // The original value is captured before the try so the finally block can put it back
            // even if logging or the call throws.
            int timeout = Timeout;
            try
            {
                Logging.writeWebServiceCall(SourceWeb, SourceDocLib, SourceFile, DestinationWeb, DestinationDocLib, DestinationFile, OverWrite);

                // Set before invokeWebMethod runs, so the larger value is in effect during the
                // service call. Other calls on the same instance made in the meantime would also
                // see it.
                base.Timeout = timeout * 6;
                result = (String)invokeWebMethod(() => dmfService.Move(SourceWeb, SourceDocLib, SourceFile, DestinationWeb, DestinationDocLib, DestinationFile, OverWrite));

            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                // Restores the saved value on every exit path, so the scaled timeout never
                // outlives this call.
                Timeout = timeout;
            }
            return result;
        }

        /// <summary>
        /// The export bytes are passed as given, together with the destination and OverWrite flag,
        /// and the reply is cast to String.
        /// </summary>
        public String ImportWithVersions(Byte[] importFile,  String DestinationWeb, String DestinationFolderURL, String DestinationFile,  Boolean OverWrite)
        {
            Logging.writeWebServiceCall(importFile, DestinationWeb, DestinationFolderURL, DestinationFile, OverWrite);

            return (String)invokeWebMethod(() => dmfService.ImportWithVersions(importFile, DestinationWeb, DestinationFolderURL, DestinationFile, OverWrite));
        }

        /// <summary>
        /// Byte-array result. Null is returned, and a string is thrown as the message.
        /// </summary>
        public Byte[] ExportWithVersions(String SourceWeb, String SourceFile)
        {
            Logging.writeWebServiceCall(SourceWeb, SourceFile);

            object result = invokeWebMethod(() => dmfService.ExportWithVersions(SourceWeb, SourceFile));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Multiple files from one SourceWeb, returned as a single byte array or null.
        /// </summary>
        public byte[] ExportMultipleWithVersions(string SourceWeb, string[] SourceFileURLs)
        {
            Logging.writeWebServiceCall(SourceWeb, SourceFileURLs);

            object result = invokeWebMethod(() => dmfService.ExportMultipleWithVersions(SourceWeb, SourceFileURLs));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The service call returns nothing, so there is no value to return or test. Failures
        /// surface only as exceptions from the call.
        /// </summary>
        public void ExportLocalWithVersions(String SourceWeb, String SourceFile, String LocalPath, String LocalFileName, String Compress)
        {
            Logging.writeWebServiceCall(SourceWeb, SourceFile, LocalPath, LocalFileName, Compress);

            // invokeWebMethod takes a delegate that returns a value, so the block returns null
            // after the void call, and that null is discarded.
            invokeWebMethod(() => { dmfService.ExportLocalWithVersions(SourceWeb, SourceFile, LocalPath, LocalFileName, Compress); return null; });
        }

        /// <summary>
        /// SourceFiles and DestinationFiles are each one string, not arrays. Unlike Move, the
        /// timeout is not scaled here.
        /// </summary>
        public String MoveMultipleFiles(String SourceWeb, String SourceDocLib, String SourceFiles, String DestinationWeb, String DestinationDocLib, String DestinationFiles, Boolean OverWrite)
        {
            Logging.writeWebServiceCall(SourceWeb, SourceDocLib, SourceFiles, DestinationWeb, DestinationDocLib, DestinationFiles, OverWrite);

            return (String)invokeWebMethod(() => dmfService.MoveMultipleFiles(SourceWeb, SourceDocLib, SourceFiles, DestinationWeb, DestinationDocLib, DestinationFiles, OverWrite));
        }

        /// <summary>
        /// Change-log form of GetValidSitesGUID, adding LastChangeToken.
        /// </summary>
        public XmlNode GetValidSitesGUIDFromChangeLog(String SiteID, String ServerURL, String LastChangeToken)
        {
            Logging.writeWebServiceCall(SiteID, ServerURL, LastChangeToken);

            object result = invokeWebMethod(() => dmfService.GetValidSitesGUIDFromChangeLog(SiteID, ServerURL, LastChangeToken));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments, String reply.
        /// </summary>
        public String Version()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.Version());
        }

        /// <summary>
        /// Forwards the site URL and property key and returns the String reply via a direct cast.
        /// </summary>
        public string GetWebAppProperty(string siteUrl, string propertykey)
        {
            Logging.writeWebServiceCall(siteUrl, propertykey);

            return (string)invokeWebMethod(() => dmfService.GetWebAppProperty(siteUrl, propertykey));
        }

        /// <summary>
        /// No arguments, String reply.
        /// </summary>
        public String ClearTreeCache()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.ClearTreeCache());
        }

        /// <summary>
        /// Returns the int from the service, or throws when the boxed result is not an int,
        /// including null.
        /// </summary>
        public Int32 EnsureUser(String WebUrl, String UserName)
        {
            Logging.writeWebServiceCall(WebUrl, UserName);

            object result = invokeWebMethod(() => dmfService.EnsureUser(WebUrl, UserName));

            if (result is int)
                return (int)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Batch form of EnsureUser. The users XmlNode goes in one request and an XmlNode comes
        /// back.
        /// </summary>
        public XmlNode EnsureUsers(XmlNode users)
        {
            Logging.writeWebServiceCall(users);

            object result = invokeWebMethod(() => dmfService.EnsureUsers(users));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments. bool test.
        /// </summary>
        public Boolean IsMOSS()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.IsMOSS());

            if (result is bool)
                return (bool)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Byte-array result with the usual null pass-through. Page is forwarded as an int without
        /// bounds checking.
        /// </summary>
        public byte[] GetDocumentPreviewPaged(String Site, String FolderName, String Leaf, int Page)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf, Page);

            object result = invokeWebMethod(() => dmfService.GetDocumentPreviewPaged(Site, FolderName, Leaf, Page));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }
        /// <summary>
        /// Unpaged preview, byte array or null.
        /// </summary>
        public byte[] GetDocumentPreview(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetDocumentPreview(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards the file location and Page. The bytes or null are returned.
        /// </summary>
        public byte[] GetPDFPage(String Site, String FolderName, String Leaf, int Page)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf, Page);

            object result = invokeWebMethod(() => dmfService.GetPDFPage(Site, FolderName, Leaf, Page));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }
        /// <summary>
        /// Byte array or null for the whole preview.
        /// </summary>
        public byte[] GetPDFPreview(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetPDFPreview(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Byte array or null.
        /// </summary>
        public byte[] GetEmailPreview(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetEmailPreview(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }
        /// <summary>
        /// Byte array or null.
        /// </summary>
        public byte[] GetEmailPreviewMHTML(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetEmailPreviewMHTML(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same location inputs as GetEmailPreviewMHTML.
        /// </summary>
        public byte[] GetEmailPreviewMHTMLWithHeader(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetEmailPreviewMHTMLWithHeader(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// tzXML is forwarded as one string alongside the file location.
        /// </summary>
        public byte[] GetEmailPreviewMHTMLAdjustForTimeZone(String Site, String FolderName, String Leaf, string tzXML)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf,tzXML);

            object result = invokeWebMethod(() => dmfService.GetEmailPreviewMHTMLAdjustForTimeZone(Site, FolderName, Leaf, tzXML));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Holder that lets GetDocumentPreviewXPSPaged return both the bytes and the page count
        /// through invokeWebMethod, which passes back only a single object.
        /// </summary>
        private class PreviewResult
        {
            public byte[] Result { get; set; }
            public int Pages { get; set; }
            public PreviewResult(byte[] res, int pages)
            {
                Result = res;
                Pages = pages;
            }
        }

        /// <summary>
        /// Byte array or null.
        /// </summary>
        public byte[] GetEmailPreviewXPS(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetEmailPreviewXPS(Site, FolderName, Leaf));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// An out parameter cannot be assigned from inside a lambda, so the delegate packs the
        /// bytes and the page count into a PreviewResult and the method unpacks them afterwards.
        /// Every path that returns assigns pages; a null result sets it to 0.
        /// </summary>
        public byte[] GetDocumentPreviewXPSPaged(String Site, String FolderName, String Leaf, int currentpage, out int pages)
        {
            // The page count is not known yet when this runs, so 0 stands in its argument position
            // in the log.
            Logging.writeWebServiceCall(Site, FolderName, Leaf, currentpage, 0);

            object result = invokeWebMethod(() =>
            {
                // The value 1 is only an initial value. The out argument of the service call
                // overwrites it before the PreviewResult is built.
                int p = 1;
                return new PreviewResult(dmfService.GetDocumentPreviewXPSPaged(Site, FolderName, Leaf, currentpage, out p), p);
            });

            if (result is PreviewResult)
            {
                // Both members are taken from the same holder instance, so the page count and the
                // bytes always belong to one reply.
                pages = (result as PreviewResult).Pages;
                return (result as PreviewResult).Result;
            }
            if (result is null)
            {
                // A null result leaves no page information, so pages reports 0 alongside the null
                // bytes.
                pages = 0;
                return null;
            }

            throw new Exception((string)result);
        }

        /// <summary>
        /// AttachmentName and AttachmentIndex both go to the service as strings. The result is a
        /// byte array or null.
        /// </summary>
        public byte[] GetEmailAttachment(String sFileUrl, String AttachmentName, String AttachmentIndex)
        {
            Logging.writeWebServiceCall(sFileUrl, AttachmentName);

            object result = invokeWebMethod(() => dmfService.GetEmailAttachment(sFileUrl, AttachmentName, AttachmentIndex));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }
            
        /// <summary>
        /// Forwards the file location and requires an XmlNode.
        /// </summary>
        public XmlNode GetEmailHeaderDetails(String Site, String FolderName, String Leaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, Leaf);

            object result = invokeWebMethod(() => dmfService.GetEmailHeaderDetails(Site, FolderName, Leaf));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments, XmlNode or throw.
        /// </summary>
        public XmlNode GetFavourites()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.GetFavourites());

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// No arguments, String reply.
        /// </summary>
        public String GetMachineName()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.GetMachineName());
        }

        /// <summary>
        /// Forwards ServiceName and requires an XmlNode.
        /// </summary>
        public XmlNode GetFarmServers(String ServiceName)
        {
            Logging.writeWebServiceCall(ServiceName);

            object result = invokeWebMethod(() => dmfService.GetFarmServers(ServiceName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Sends the caller's XmlNode and expects an XmlNode reply, or throws.
        /// </summary>
        public XmlNode SaveFavourites(XmlNode Favorites)
        {
            Logging.writeWebServiceCall(Favorites);

            object result = invokeWebMethod(() => dmfService.SaveFavourites(Favorites));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The reply is cast directly to String.
        /// </summary>
        public String GetItemsMetadata(String WebUrl, String DocLib, String ItemID)
        {
            Logging.writeWebServiceCall(WebUrl, DocLib, ItemID);
            //NOTE: This is a BUG in 2013 where the getItemsMetadata dosent align with the declaration in the service
            return (String)invokeWebMethod(() => dmfService.GetItemsMetaData(WebUrl,DocLib,ItemID));
        }

        /// <summary>
        /// No arguments, String reply.
        /// </summary>
        public String CheckPtr()
        {
            Logging.writeWebServiceCall();

            return (String)invokeWebMethod(() => dmfService.CheckPtr());
        }

        /// <summary>
        /// Byte array or null, as with the other byte-array methods.
        /// </summary>
        public byte[] GetDMFLogs()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.GetDMFLogs());

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards ServerURL and requires an XmlNode.
        /// </summary>
        public XmlNode GetSiteCollectionsCache(String ServerURL)
        {
            Logging.writeWebServiceCall(ServerURL);

            object result = invokeWebMethod(() => dmfService.GetSiteCollectionsCache(ServerURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// String reply via a direct cast.
        /// </summary>
        public String ClearSiteCollectionsCache(String ServerURL)
        {
            Logging.writeWebServiceCall(ServerURL);

            return (String)invokeWebMethod(() => dmfService.ClearSiteCollectionsCache(ServerURL));
        }

        /// <summary>
        /// The only method keyed by a Guid rather than an id string.
        /// </summary>
        public XmlNode GetSiteCollectionDetails(Guid siteId)
        {
            Logging.writeWebServiceCall(siteId);

            object result = invokeWebMethod(() => dmfService.GetSiteCollectionDetails(siteId));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards WebUrl and requires an XmlNode.
        /// </summary>
        public XmlNode GetWebDetailsFromURL(String WebUrl)
        {
            Logging.writeWebServiceCall(WebUrl);

            object result = invokeWebMethod(() => dmfService.GetWebDetailsFromURL(WebUrl));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Id-keyed counterpart of GetWebDetailsFromURL.
        /// </summary>
        public XmlNode GetWebDetailsFromId(String webId)
        {
            Logging.writeWebServiceCall(webId);

            object result = invokeWebMethod(() => dmfService.GetWebDetailsFromId(webId));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// String reply via a direct cast.
        /// </summary>
        public string DeleteFile(string fileName)
        {
            Logging.writeWebServiceCall(fileName);

            return (string)invokeWebMethod(() => dmfService.DeleteFile(fileName));
        }

        /// <summary>
        /// Direct cast to XmlElement with no type test. Null passes through, and any other type
        /// throws InvalidCastException.
        /// </summary>
        public XmlElement DeleteFilesAndFolders(XmlNode files)
        {
            Logging.writeWebServiceCall(files);

            return (XmlElement)invokeWebMethod(() => dmfService.DeleteFilesAndFolders(files));
        }

        /// <summary>
        /// Byte array or null.
        /// </summary>
        public byte[] GetListCompressed(String ListName)
        {
            Logging.writeWebServiceCall(ListName);

            object result = invokeWebMethod(() => dmfService.GetListCompressed(ListName));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same handling as GetListCompressed, but the list is identified by URL.
        /// </summary>
        public byte[] GetListCompressedFromLocation(string listurl)
        {
            Logging.writeWebServiceCall(listurl);

            object result = invokeWebMethod(() => dmfService.GetListCompressedFromLocation(listurl));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards url and requires an XmlNode.
        /// </summary>
        public XmlNode GetListDetailsFromURL(String url)
        {
            Logging.writeWebServiceCall(url);

            object result = invokeWebMethod(() => dmfService.GetListDetailsFromURL(url));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards sFileName and requires an XmlNode.
        /// </summary>
        public XmlNode GetListDetailsFromFileName(String sFileName)
        {
            Logging.writeWebServiceCall(sFileName);

            object result = invokeWebMethod(() => dmfService.GetListDetailsFromFileName(sFileName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Uncompressed String reply, returned via a direct cast, unlike GetListCompressed.
        /// </summary>
        public String GetList(String ListName)
        {
            Logging.writeWebServiceCall(ListName);

            return (String)invokeWebMethod(() => dmfService.GetList(ListName));
        }

        /// <summary>
        /// Byte array or null. The same inputs as GetChildrenOfCurrentWeb.
        /// </summary>
        public byte[] GetChildrenOfCurrentWebCompressed(String SiteID, String WebID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL);

            object result = invokeWebMethod(() => dmfService.GetChildrenOfCurrentWebCompressed(SiteID, WebID, ServerURL));

            if (result is byte[])
                return (byte[])result;
            if (result is null)
                return null;

            throw new Exception((string)result);
        }

        /// <summary>
        /// XmlNode form of GetChildrenOfCurrentWebCompressed. Here null throws instead of being
        /// returned.
        /// </summary>
        public XmlNode GetChildrenOfCurrentWeb(String SiteID, String WebID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL);

            object result = invokeWebMethod(() => dmfService.GetChildrenOfCurrentWeb(SiteID, WebID, ServerURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Passes all six identifiers (folder URL, GUID and ID together) in the given order.
        /// </summary>
        public XmlNode GetFolders(String SiteID, String WebID, String DocumentLibraryID, String FolderURL, String FolderGUID, String FolderID)
        {
            Logging.writeWebServiceCall(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID);

            object result = invokeWebMethod(() => dmfService.GetFolders(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// GetFolders plus Filter and UrlFilter.
        /// </summary>
        public XmlNode GetFoldersFiltered(String SiteID, String WebID, String DocumentLibraryID, String FolderURL, String FolderGUID, String FolderID, String Filter, String UrlFilter)
        {
            Logging.writeWebServiceCall(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID, Filter, UrlFilter);

            object result = invokeWebMethod(() => dmfService.GetFoldersFiltered(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID, Filter, UrlFilter));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same inputs as GetFolders, sent to the proxy's GetFoldersTest.
        /// </summary>
        public XmlNode GetFoldersTest(String SiteID, String WebID, String DocumentLibraryID, String FolderURL, String FolderGUID, String FolderID)
        {
            Logging.writeWebServiceCall(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID);

            object result = invokeWebMethod(() => dmfService.GetFoldersTest(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// GetFolders plus UserID.
        /// </summary>
        public XmlNode GetFoldersWithUserID(String SiteID, String WebID, String DocumentLibraryID, String FolderURL, String FolderGUID, String FolderID, String UserID)
        {
            Logging.writeWebServiceCall(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID, UserID);

            object result = invokeWebMethod(() => dmfService.GetFoldersWithUserID(SiteID, WebID, DocumentLibraryID, FolderURL, FolderGUID, FolderID, UserID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Void service call wrapped in a delegate that returns null, as in
        /// ExportLocalWithVersions.
        /// </summary>
        public void ClearWebCache(String SiteID, String WebID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL);

            invokeWebMethod(() => { dmfService.ClearWebCache(SiteID, WebID, ServerURL); return null; });
        }

        /// <summary>
        /// Same void-call pattern as ClearWebCache, with the same three identifiers.
        /// </summary>
        public void FillWebCache(String SiteID, String WebID, String ServerURL)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ServerURL);

            invokeWebMethod(() => { dmfService.FillWebCache(SiteID, WebID, ServerURL); return null; });
        }

        /// <summary>
        /// Looks up one term by set and term GUID within the given site and web.
        /// </summary>
        public XmlNode GetTerm(String sSiteID, String sWebID, String sServerURL, String sTermSetID, String sTermGUID)
        {
            Logging.writeWebServiceCall(sSiteID, sWebID, sServerURL, sTermSetID, sTermGUID);

            object result = invokeWebMethod(() => dmfService.GetTerm(sSiteID, sWebID, sServerURL, sTermSetID, sTermGUID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Keyed by web URL, term set and anchor id.
        /// </summary>
        public XmlNode GetTermByAnchorId(String sWebUrl, String sTermSetID, String sAnchorId)
        {
            Logging.writeWebServiceCall(sWebUrl, sTermSetID, sAnchorId);

            object result = invokeWebMethod(() => dmfService.GetTermByAnchorId(sWebUrl, sTermSetID, sAnchorId));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards the filter and field name together with the site, web, term set and list ids.
        /// </summary>
        public XmlNode GetTerms(String sSiteID, String sWebID, String sServerURL, String sTermSetID, String sListID, String sFilter, String sFieldName)
        {
            Logging.writeWebServiceCall(sSiteID, sWebID, sServerURL, sTermSetID, sListID, sFilter, sFieldName);

            object result = invokeWebMethod(() => dmfService.GetTerms(sSiteID, sWebID, sServerURL, sTermSetID, sListID, sFilter, sFieldName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards web URL, list and field name.
        /// </summary>
        public XmlNode GetTermSet(String sWebURL, String sListName, String sFieldName)
        {
            Logging.writeWebServiceCall(sWebURL, sListName, sFieldName);

            object result = invokeWebMethod(() => dmfService.GetTermSet(sWebURL, sListName, sFieldName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The result is unboxed to a Guid only after a type test, so null or a string throws an
        /// Exception.
        /// </summary>
        public Guid CreateTerm(String sSiteID, String sWebID, String sTermSetID, String termValue, Int32 LCID, String parentTermID)
        {
            Logging.writeWebServiceCall(sSiteID, sWebID, sTermSetID, termValue, LCID, parentTermID);

            object result = invokeWebMethod(() => dmfService.CreateTerm(sSiteID, sWebID, sTermSetID, termValue, LCID, parentTermID));

            if (result is Guid)
                return (Guid)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// URL-based overload that calls the proxy's CreateWithLocation instead of CreateTerm. The
        /// Guid test is the same.
        /// </summary>
        public Guid CreateTerm(String sWebURL, String sTermSetID, String termValue, Int32 LCID, String parentTermID)
        {
            Logging.writeWebServiceCall(sWebURL, sTermSetID, termValue, LCID, parentTermID);

            object result = invokeWebMethod(() => dmfService.CreateWithLocation(sWebURL, sTermSetID, termValue, LCID, parentTermID));

            if (result is Guid)
                return (Guid)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// A single string result is not a string[], so it becomes the Exception message.
        /// </summary>
        public String[] ValidateTerms(string termsetid, string[] termids)
        {
            Logging.writeWebServiceCall(termsetid,termids);

            object result = invokeWebMethod(() => dmfService.ValidateTerms(termsetid, termids));

            if (result is string[])
                return (string[])result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Same inputs as GetTermSet, sent to the details operation.
        /// </summary>
        public XmlNode GetTermSetDetails(String sWebURL, String sListName, String sFieldName)
        {
            Logging.writeWebServiceCall(sWebURL, sListName, sFieldName);

            object result = invokeWebMethod(() => dmfService.GetTermSetDetails(sWebURL, sListName, sFieldName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Tries GetItemsMetadataFilterTaxSupport first. If the server rejects its SOAPAction, it
        /// falls back to GetItemsWithMetadataFilter with exactly the same arguments.
        /// </summary>
        public String GetItemsWithMetadataFilter(String url, String fileTypes, String pageSize, String pagingInfo, String orderBy, String sortAscending, String filterTerm, String termSetID, Boolean blnIncludeDescendents, String viewName, String showSubFolders, String sFieldName, String filterColumn, String filterValue, String keyFilters, String contentType, String contentTypeValue)
        {
            Logging.writeWebServiceCall(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName, filterColumn, filterValue, keyFilters, contentType, contentTypeValue);

            return (String)invokeWebMethod(() => 
            {
                try
                {
                    return dmfService.GetItemsMetadataFilterTaxSupport(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName, filterColumn, filterValue, keyFilters, contentType, contentTypeValue);
                }
                catch (Exception ex)
                {
                    //this is a compatibility job, there could be, and probably is a better way of working this out, but we will start with the simple option
                    //we do know that browsers dont know how to deal with this, so we need to fail back, but not before loosing some functionality
                    if (ex.Message.ToLowerInvariant().Contains("server did not recognize the value of http header soapaction"))
                    {
                        // Unlike the group-by fallbacks, this one passes every caller argument, so
                        // no input is dropped.
                        return dmfService.GetItemsWithMetadataFilter(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName, filterColumn, filterValue, keyFilters, contentType, contentTypeValue);
                    }
                    throw;
                }
            });
        }

        /// <summary>
        /// hashvalue is compared by the service within one column of the library.
        /// </summary>
        public XmlNode CheckDuplicateForColumn(String weburl, String libraryid, String columnname, String hashvalue)
        {
            Logging.writeWebServiceCall(weburl, libraryid, columnname, hashvalue);

            object result = invokeWebMethod(() => dmfService.CheckDuplicateForColumn(weburl, libraryid, columnname, hashvalue));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The column-less form of CheckDuplicateForColumn.
        /// </summary>
        public XmlNode CheckDuplicate(String weburl, String libraryid, String hashvalue)
        {
            Logging.writeWebServiceCall(weburl, libraryid, hashvalue);

            object result = invokeWebMethod(() => dmfService.CheckDuplicate(weburl, libraryid, hashvalue));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Calls the proxy's GetMetaDataNavigationNodes (capital D).
        /// </summary>
        public XmlNode GetMetadataNavigationNodes(String sSiteID, String sWebID, String sListID)
        {
            Logging.writeWebServiceCall(sSiteID, sWebID, sListID);

            object result = invokeWebMethod(() => dmfService.GetMetaDataNavigationNodes(sSiteID, sWebID, sListID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// URL-keyed form, calling GetMetaDataNavigationNodesFromURL.
        /// </summary>
        public XmlNode GetMetadataNavigationNodesFromURL(String sURL)
        {
            Logging.writeWebServiceCall(sURL);

            object result = invokeWebMethod(() => dmfService.GetMetaDataNavigationNodesFromURL(sURL));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards site, list id and field id.
        /// </summary>
        public XmlNode GetFieldDetails(String Site, String ListID, String FieldID)
        {
            Logging.writeWebServiceCall(Site, ListID, FieldID);

            object result = invokeWebMethod(() => dmfService.GetFieldDetails(Site, ListID, FieldID));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards the site, web and list ids and the field name.
        /// </summary>
        public XmlNode GetTermSetForIDs(String SiteID, String WebID, String ListID, String FieldName)
        {
            Logging.writeWebServiceCall(SiteID, WebID, ListID, FieldName);

            object result = invokeWebMethod(() => dmfService.GetTermSetForIDs(SiteID, WebID, ListID, FieldName));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards web URL and list name.
        /// </summary>
        public XmlNode GetTermSetsForList(String weburl, String listname)
        {
            Logging.writeWebServiceCall(weburl, listname);

            object result = invokeWebMethod(() => dmfService.GetTermSetsForList(weburl, listname));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// A null array from the service yields null. Otherwise the array's elements are copied
        /// into a new List inside the delegate. The outer cast has no type test.
        /// </summary>
        public List<HoldItem> GetAvailableHolds(String siteURL)
        {
            Logging.writeWebServiceCall(siteURL);

            return (List<HoldItem>)invokeWebMethod(() => dmfService.GetAvailableHolds(siteURL) == null ? null : new List<HoldItem>(dmfService.GetAvailableHolds(siteURL)));
        }

        /// <summary>
        /// Same null-or-List conversion as GetAvailableHolds.
        /// </summary>
        public List<HoldItem> GetHoldsForFile(string siteURL)
        {
            Logging.writeWebServiceCall(siteURL);

            return (List<HoldItem>)invokeWebMethod(() => dmfService.GetHoldsForFile(siteURL) == null ? null : new List<HoldItem>(dmfService.GetHoldsForFile(siteURL)));
        }

        /// <summary>
        /// Direct cast to ComplianceItem, so null passes through and any other type throws
        /// InvalidCastException.
        /// </summary>
        public ComplianceItem GetComplianceData(String sFileURL)
        {
            Logging.writeWebServiceCall(sFileURL);

            return (ComplianceItem)invokeWebMethod(() => dmfService.GetComplianceData(sFileURL));
        }

        public byte[] GetImagePreview(String Site, String FolderName, String FileLeaf)
        {
            Logging.writeWebServiceCall(Site, FolderName, FileLeaf);
            throw new NotImplementedException("GetImagePreview is not implemented. Use GetDocumentPreview instead.");
        }

        #endregion

        /// <summary>
        /// Calls the proxy's UndeclareFileAsRecord. The String reply is returned via a direct cast.
        /// </summary>
        public String UndeclareRecord(string fileName)
        {
            Logging.writeWebServiceCall(fileName);

            return (String)invokeWebMethod(() => dmfService.UndeclareFileAsRecord(fileName));
        }
        /// <summary>
        /// Calls DeclareFileAsRecord. The String reply is returned unchecked.
        /// </summary>
        public String DeclareRecord(string fileName)
        {
            Logging.writeWebServiceCall(fileName);

            return (String)invokeWebMethod(() => dmfService.DeclareFileAsRecord(fileName));
        }

        /// <summary>
        /// String reply via a direct cast.
        /// </summary>
        public String AddExemption(String fileName)
        {
            Logging.writeWebServiceCall(fileName);

            return (String)invokeWebMethod(() => dmfService.AddExemption(fileName));
        }

        /// <summary>
        /// Counterpart of AddExemption.
        /// </summary>
        public String RemoveExemption(String fileName)
        {
            Logging.writeWebServiceCall(fileName);

            return (String)invokeWebMethod(() => dmfService.RemoveExemption(fileName));
        }
        /// <summary>
        /// holdID is an int and holdListURL names the list that holds it. The comment and both
        /// values are logged.
        /// </summary>
        public String PutFileOnHold(String fileName, String holdComment, Int32 holdID, String holdListURL)
        {
            Logging.writeWebServiceCall(fileName, holdComment, holdID, holdListURL);

            return (String)invokeWebMethod(() => dmfService.PutFileOnHold(fileName, holdComment, holdID, holdListURL));
        }

        /// <summary>
        /// Same inputs as PutFileOnHold, sent to the release operation.
        /// </summary>
        public String TakeFileOffHold(string fileName, String holdComment, Int32 holdID, String holdListURL)
        {
            Logging.writeWebServiceCall(fileName, holdComment, holdID, holdListURL);

            return (String)invokeWebMethod(() => dmfService.TakeFileOffHold(fileName, holdComment, holdID, holdListURL));
        }

        /// <summary>
        /// Calls the proxy's getLocaleId. The int is returned only when the result is an int, and
        /// otherwise the method throws.
        /// </summary>
        public int getLocalId()
        {
            Logging.writeWebServiceCall();

            object result = invokeWebMethod(() => dmfService.getLocaleId());

            if (result is int)
                return (int)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Lower-case getFolderDetails returns an XmlNode. The capitalised GetFolderDetails below
        /// calls a different proxy operation and returns a FolderMetadataInfo.
        /// </summary>
        public XmlNode getFolderDetails(String folderUrl)
        {
            Logging.writeWebServiceCall(folderUrl);

            object result = invokeWebMethod(() => dmfService.getFolderDetails(folderUrl));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards folderUrl and requires an XmlNode.
        /// </summary>
        public XmlNode GetFolderItemDetails(String folderUrl)
        {
            Logging.writeWebServiceCall(folderUrl);

            object result = invokeWebMethod(() => dmfService.GetFolderItemDetails(folderUrl));

            if (result is XmlNode)
                return (XmlNode)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Typed counterpart of getFolderDetails. Any result other than a FolderMetadataInfo
        /// throws.
        /// </summary>
        public FolderMetadataInfo GetFolderDetails(String folderUrl)
        {
            Logging.writeWebServiceCall(folderUrl);

            object result = invokeWebMethod(() => dmfService.GetFolderDetails(folderUrl));

            if (result is FolderMetadataInfo)
                return (FolderMetadataInfo)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The reply is an XmlNode rather than a bool, so success or failure details are left for
        /// the caller to read from it.
        /// </summary>
        public XmlNode DeleteFolder(string folderUrl)
        {
            Logging.writeWebServiceCall(folderUrl);

            object result = invokeWebMethod(() => dmfService.DeleteFolder(folderUrl));

            if (result is XmlNode)
                return (XmlNode)result;
            
            throw new Exception((string)result);
        }

        /// <summary>
        /// Forwards the folder URL and new name and requires an XmlNode.
        /// </summary>
        public XmlNode RenameFolder(string folderUrl, string name)
        {
            Logging.writeWebServiceCall(folderUrl, name);

            object result = invokeWebMethod(() => dmfService.RenameFolder(folderUrl, name));
            
            if (result is XmlNode)
                return (XmlNode)result;
            
            throw new Exception((string)result);
        }

        /// <summary>
        /// Type-tested DataTable result. A string becomes the Exception message.
        /// </summary>
        public DataTable GetAuditInfoForSPFile(string itemUrl)
        {
            Logging.writeWebServiceCall(itemUrl);

            object result = invokeWebMethod(() => dmfService.GetAuditInfoForSPFile(itemUrl));

            if (result is DataTable)
                return (DataTable)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The same type goes in and out. The service's reply is returned, not the caller's
        /// argument.
        /// </summary>
        public ValidateItemsArg ValidateItems(ValidateItemsArg arg)
        {
            Logging.writeWebServiceCall(arg);

            object result = invokeWebMethod(() => dmfService.ValidateItems(arg));

            if (result is ValidateItemsArg)
                return (ValidateItemsArg)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// int test as with EnsureUser.
        /// </summary>
        public int getUserRating(string pathToFile)
        {
            Logging.writeWebServiceCall(pathToFile);

            object result = invokeWebMethod(() => dmfService.getUserRating(pathToFile));

            if (result is int)
                return (int)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// ToList runs inside the delegate and copies the service's array into a
        /// List&lt;string&gt;. A null array would make ToList throw ArgumentNullException there.
        /// </summary>
        public List<string> GetVersions(string pathToFile)
        {
            Logging.writeWebServiceCall(pathToFile);

            object result = invokeWebMethod(() => dmfService.GetVersions(pathToFile).ToList());

            if (result is List<string>)
                return (List<string>) result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Type-tested XmlElement, unlike the direct XmlElement casts in DeleteFilesAndFolders and
        /// GetItemsByPathOrId.
        /// </summary>
        public XmlElement GetVersionData(string pathToFile)
        {
            Logging.writeWebServiceCall(pathToFile);

            object result = invokeWebMethod(() => dmfService.GetVersionData(pathToFile));

            if (result is XmlElement)
                return (XmlElement)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// The array is copied into a new List inside the delegate, and constructing that List from
        /// a null array throws ArgumentNullException.
        /// </summary>
        public List<BusinessDataEntityField> GetBusinessDataEntityInstance(string systemInstance, string entityName,
    string entityIdentity)
        {
            Logging.writeWebServiceCall(systemInstance,entityName,entityIdentity);

            object result = invokeWebMethod(() => new List<BusinessDataEntityField>(dmfService.GetBusinessDataEntityInstance(systemInstance,entityName,entityIdentity)));

            if (result is List<BusinessDataEntityField>)
                return (List<BusinessDataEntityField>)result;

            throw new Exception((string)result);
        }

        /// <summary>
        /// Returns the int from the service or throws. The folder is named under parentFolderUrl
        /// with the given content type id.
        /// </summary>
        public int AddFolder(string parentFolderUrl, string newFolderName,string contentTypeId)
        {
            Logging.writeWebServiceCall(parentFolderUrl,newFolderName,contentTypeId);

            object result = invokeWebMethod(() => dmfService.AddFolder(parentFolderUrl, newFolderName, contentTypeId));

            if (result is int)
                return (int)result;

            throw new Exception((string)result);
        }


        /// <summary>
        /// Like SetFileProperties without the checkIn flag.
        /// </summary>
        public XmlNode SetItemProperties(string ListName, XmlNode xmlPropertyUpdates, string webID, string itemID)
        {
            Logging.writeWebServiceCall(ListName, xmlPropertyUpdates, webID, itemID);
            object result = invokeWebMethod(() => dmfService.SetItemProperties(ListName, xmlPropertyUpdates, webID, itemID));
            if (result is XmlNode)
                return (XmlNode)result;
            throw new Exception((string)result);
        }
        /// <summary>
        /// Direct cast to XmlElement. Null passes through and any other type throws
        /// InvalidCastException.
        /// </summary>
        public XmlElement GetItemsByPathOrId(XmlNode files)
        {
            Logging.writeWebServiceCall(files);

            return (XmlElement)invokeWebMethod(() => dmfService.GetItemsByPathOrId(files));
        }
    }
}
