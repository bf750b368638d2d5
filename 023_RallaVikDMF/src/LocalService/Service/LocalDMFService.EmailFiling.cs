using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using Folder = Microsoft.SharePoint.Client.Folder;
using ResultType = RallaVik.DMF.WPFExtensions.Windows.Dialogs.ResultType;

namespace RallaVik.DMF.LocalService.Service
{
    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack
    {
        #region Search

        /// <summary>
        /// Creates a <see cref="SiteSearchResult"/>.
        /// </summary>
        /// <param name="path">The <see cref="SiteSearchResult"/> path.</param>
        /// <param name="url">>The <see cref="SiteSearchResult"/> url.</param>
        /// <param name="contentClass">>The <see cref="SiteSearchResult"/> content class.</param>
        /// <param name="title">>The <see cref="SiteSearchResult"/> title.</param>
        /// <param name="webTemplate">>The <see cref="SiteSearchResult"/> webTemplate.</param>
        /// <param name="contentType">The <see cref="SiteSearchResult"/> content type.</param>
        /// <param name="contentTypeId">The <see cref="SiteSearchResult"/> content type Id.</param>
        /// <returns>A <see cref="SiteSearchResult"/> if its a valid site/library/folder, otherwise <c>null</c>.</returns>
        private SiteSearchResult CreateSiteResult(string path, string url, string contentClass, string title, string webTemplate, string contentType, string contentTypeId)
        {
            try
            {
                SiteSearchResult result = null;
                // WebFldr.aspx paths are skipped and give null whatever their content class.
                if (!path.EndsWith("WebFldr.aspx"))
                {
                    if (contentClass == "STS_Web")
                    {
                        // When a url is given it takes precedence over path as the result's
                        // address. The same applies to every branch below.
                        result = url == null ? new SiteSearchResult(path, title, ResultType.Site, false) : new SiteSearchResult(url, title, ResultType.Site, false);
                    }
                    else if (contentClass.StartsWith("STS_ListItem"))
                    {
                        // A content type id starting with "0x0120D520", or a name ending in
                        // "Document Set", marks a document set. Any other list item is treated as
                        // a folder.
                        if ((contentTypeId.StartsWith("0x0120D520") || contentType.EndsWith("Document Set")))
                        {
                            result = url == null ? new SiteSearchResult(path, title, ResultType.DocumentSet, false) : new SiteSearchResult(url, title, ResultType.DocumentSet, false);
                        }
                        else
                        {
                            result = url == null ? new SiteSearchResult(path, title, ResultType.Folder, false) : new SiteSearchResult(url, title, ResultType.Folder, false);
                        }
                    }
                    else if (contentClass.StartsWith("STS_List"))
                    {
                        result = url == null ? new SiteSearchResult(path, title, ResultType.Library, false) : new SiteSearchResult(url, title, ResultType.Library, false);
                    }
                    else if (contentClass.StartsWith("STS_Site"))
                    {
                        ResultType resultType;
                        // A webTemplate that is null or unknown falls through to SiteCollection.
                        switch (webTemplate)
                        {
                            case "GROUP":

                                resultType = ResultType.Office365Site;
                                break;
                            case "SPSPERS":
                                resultType = ResultType.OneDriveSite;
                                break;
                            default:
                                resultType = ResultType.SiteCollection;
                                break;
                        }

                        result = url == null ? new SiteSearchResult(path, title, resultType, false) : new SiteSearchResult(url, title, resultType, false);
                    }
                    // An unrecognised contentClass leaves result null. A null contentClass,
                    // contentTypeId or contentType throws, and the catch below turns that into
                    // null as well.
                    return result;
                }
                return null;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(string.Format("Exception occurred while trying to create site result for search site tree: {0}", ex));
                return null;
            }
        }

        /// <summary>
        /// Gets the corporate rules for the specific organization
        /// </summary>
        /// <param name="corporateRulesFilePath"> The organization rules url <see cref="string"/></param>
        /// <returns>The corporate rules xml as a <see cref="string"/></returns>
        public string GetCorporateRules(string corporateRulesFilePath)
        {
            try
            {
                string result = string.Empty;

                Uri outputURI;
                if (Uri.TryCreate(corporateRulesFilePath, UriKind.Absolute, out outputURI))
                {
                    if ((corporateRulesFilePath.StartsWith("http:") || corporateRulesFilePath.StartsWith("https:")))
                    {
                        corporateRulesFilePath = Uri.UnescapeDataString(corporateRulesFilePath.ToLower().Trim());

                        string cacheKey = LocalServiceCache.BuildCacheKey("CorporateRules", corporateRulesFilePath);
                        string corporateRule;
                        // A cached value is returned without being downloaded again, even when it
                        // is empty.
                        if (LocalServiceCache.Default.TryGetValue(cacheKey, out corporateRule))
                        {
                            return corporateRule;
                        }

                        mvWebClient webClient = new mvWebClient(GetWebUrlFromUrl(corporateRulesFilePath));
                        result = webClient.DownloadString(new Uri(corporateRulesFilePath));
                    }
                }
                // Reached on every path that doesn't hit the cache, including a non-absolute or
                // non-http(s) path. Then result is still empty and the key is built from the
                // unnormalised path. An empty result is also cached, so later calls return it
                // until ClearCorporateRules runs.
                string key = LocalServiceCache.BuildCacheKey("CorporateRules", corporateRulesFilePath);
                LocalServiceCache.Default.Set(key, result, null);
                return result;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError("Failed to get corporate rules for file '" + corporateRulesFilePath + "'. " + ex.ToString());
                return string.Empty;
            }
        }

        /// <summary>
        /// Clears the corporate rules from cache
        /// </summary>
        /// <param name="corporateRulesFilePath"> The organization rules url <see cref="string"/></param>
        public void ClearCorporateRules(string corporateRulesFilePath)
        {
            corporateRulesFilePath = Uri.UnescapeDataString(corporateRulesFilePath.ToLower().Trim());

            string cacheKey = LocalServiceCache.BuildCacheKey("CorporateRules", corporateRulesFilePath);
            LocalServiceCache.Default.Remove(cacheKey);
        }

        /// <summary>
        /// Returns an Email filing tag, given a Document Set URL.
        /// </summary>
        /// <param name="documentSetUrl">The url of the document set</param>
        /// <param name="contentTypeName">The content type name that should trigger building the email filing tag</param>
        /// <param name="internalFieldNames">The internal column names that will be used to get the email filing tag field values</param>
        /// <param name="separator">The separator to separate the email filing tag field values</param>
        /// <returns>A email filing tag string.</returns>
        public string GetEmailFilingTagFromDocumentSetProperties(string documentSetUrl, string contentTypeName, string[] internalFieldNames, string separator)
        {
            using (miveRenClientContext ctx = new miveRenClientContext(GetWebUrlFromUrl(documentSetUrl), false))
            {
                var emailfilingTag = string.Empty;
                try
                {
                    // Only the path part of the url is passed as the server relative folder url.
                    var relativeUrl = new Uri(documentSetUrl).LocalPath.ToString();
                    Folder itemFolder = ctx.Web.GetFolderByServerRelativeUrl(relativeUrl);
                    ctx.Load(itemFolder.ListItemAllFields, i => i.ContentType.Id, i => i.ContentType.Name);
                    ctx.Load(itemFolder.ListItemAllFields);
                    // ListItemAllFields is loaded both with the content type id and name and in
                    // full, so that FieldValues is filled too, and all of it is fetched in a
                    // single round trip.
                    ctx.ExecuteQuery();

                    var ctId = itemFolder.ListItemAllFields.ContentType.Id.ToString();
                    var ctName = itemFolder.ListItemAllFields.ContentType.Name.ToString();

                    // "0x0120D520" is the document set content type id prefix. The tag is built
                    // only when the item is a document set and its content type name matches
                    // contentTypeName, ignoring case. Otherwise an empty string is returned.
                    if (ctId.StartsWith("0x0120D520") && contentTypeName.Equals(ctName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        foreach (var internalFieldName in internalFieldNames)
                        {
                            if (itemFolder.ListItemAllFields.FieldValues.ContainsKey(internalFieldName) && itemFolder.ListItemAllFields.FieldValues[internalFieldName] != null)
                            {
                                emailfilingTag = string.Format("{0}{1}{2}", emailfilingTag, itemFolder.ListItemAllFields.FieldValues[internalFieldName], separator);
                            }
                            else
                            {
                                // The first missing or null field ends the loop, so the tag holds
                                // only the values before it. For example, fields A, B, C with B
                                // null give "valueA" and never include C.
                                break;
                            }
                        }
                        // Only one trailing separator character is stripped, and char.Parse throws
                        // unless separator is exactly one character. Any throw here is caught
                        // below and the tag comes back as built up to that point, without
                        // trimming.
                        emailfilingTag = emailfilingTag.TrimEnd(char.Parse(separator));
                    }
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteError(
                        "Exception occurred while trying to get email filing tag from document set properties. documentSetUrl:" +
                        documentSetUrl +
                        ", contentTypeName: " + contentTypeName + ", " +
                        string.Format("internalFieldNames: {0}, separator: {1}. {2}", string.Join(", ", internalFieldNames), separator, ex.ToString()));
                }
                return emailfilingTag;
            }
        }

        /// <summary>
        /// Add/remove email filing tag entryids to/from the cache.
        /// </summary>
        /// <param name="entryId">the email filing tag entry Id.</param>
        /// <param name="subject">the email filing tag subject.</param>
        /// <param name="sentTime">the email send time.</param>
        /// <param name="operation">Add/Delete to add/remove to/from the cache.</param>
        /// <param name="saveOnSendOperation">the operation to be performed whhile Sending the mail with Save&Send</param>
        public void UpdateEntryIdToCache(string entryId, string subject, DateTime sentTime, string operation, string saveOnSendOperation)
        {
            string cacheKey = LocalServiceCache.BuildCacheKey("SendAndSaveObject");
            // A single list shared by all callers lives under one cache key, and it is created
            // empty on first use. Updates change that shared list in place.
            List<SendAndSaveObject> sendAndSaveObjects = LocalServiceCache.Default.AddOrGetExisting(cacheKey, () =>
            {
                return new List<SendAndSaveObject>();
            }, null);

            // Any operation other than "Add" or "Delete" is ignored without notice.
            switch (operation)
            {
                case "Add":
                    // Entry ids are kept unique, so adding an existing id does nothing. The trace
                    // line is still written either way.
                    if (sendAndSaveObjects.FirstOrDefault(s => s.EntryId == entryId) == null)
                    {
                        sendAndSaveObjects.Add(
                            new SendAndSaveObject
                            {
                                EntryId = entryId,
                                Subject = subject,
                                SentTime = sentTime,
                                SaveOnSendOperation = saveOnSendOperation
                            });
                    }
                    DMFUtilities.Trace.WriteInformation(string.Format("EntryId item added to the cache - {0} {1}",entryId, subject));
                    break;
                case "Delete":
                    if (sendAndSaveObjects.FirstOrDefault(s => s.EntryId == entryId) != null)
                    {
                        sendAndSaveObjects.Remove(sendAndSaveObjects.FirstOrDefault(s => s.EntryId == entryId));
                    }
                    DMFUtilities.Trace.WriteInformation(string.Format("EntryId item deleted from the cache - {0} {1}",entryId, subject));
                    break;
            }
        }

        /// <summary>
        /// Checks whether the mail exist in the email filing tag entryid cache
        /// </summary>
        /// <param name="entryId">The email filing tag entry Id.</param>
        /// <param name="subject">The email filing tag subject.</param>
        /// <param name="sentTime">The email send time.</param>
        /// <returns>The operation to be performed.</returns>
        public string IsEntryIdInCache(string entryId, string subject, DateTime sentTime)
        {
            string operation = string.Empty;

            string cacheKey = LocalServiceCache.BuildCacheKey("SendAndSaveObject");
            List<SendAndSaveObject> sendAndSaveObjects = LocalServiceCache.Default.AddOrGetExisting(cacheKey, () =>
            {
                return new List<SendAndSaveObject>();
            }, null);

            // It has seen that entryid is being changed after filing in case of repodirect mails being replaced back to delegate mailbox.
            // This is happening during Save&Send for the delegator Repodirect mails.
            // Hence checking entryid wont be apt in such cases and we need to match using subject as well.
            // We do see less likelihood of having exact subject and Reception time by the delegate. 
            // Check the subject and expiry based on the time sent ( 10 seconds elapsed )
            if (sendAndSaveObjects.FirstOrDefault(s => s.Subject == subject && (DateTime.Now - s.SentTime).TotalSeconds < 10) != null)
            {
                // Found again by subject plus a sent time under 10 seconds old, not by entry id. A
                // match is removed from the tracked list before its operation is returned, so each
                // sent mail yields its operation once. For example, a mail sent 4 seconds ago with
                // the same subject matches, and one sent 12 seconds ago does not.
                SendAndSaveObject sentMail = sendAndSaveObjects.FirstOrDefault(s => s.Subject == subject && (DateTime.Now - s.SentTime).TotalSeconds < 10);
                UpdateEntryIdToCache(sentMail.EntryId, sentMail.Subject, sentMail.SentTime, "Delete", sentMail.SaveOnSendOperation);
                return sentMail.SaveOnSendOperation;
            }
            return operation;
        }
        #endregion
    }
}
