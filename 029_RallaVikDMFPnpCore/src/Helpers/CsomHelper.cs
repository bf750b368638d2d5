/*
 * Wraps SharePoint client object model calls for a provisioning run: permission and tenant-access
 * checks, term store reads, site collection, site and list creation or update, deletion of lists,
 * content types and views, list item creation, search configuration import, and user and
 * administrator management. Each method opens its own ClientContext from the factory held by the
 * base class, queues loads or changes, runs ExecuteQuery and disposes the context, so no context
 * or loaded object is shared between calls. Most failures are rethrown as ProvisioningException
 * whose message starts with the method name and the URL involved, while the yes/no checks turn
 * some failures into false. List creation and update first check or reshape the SiteList
 * definition, then hand it to UpdateListWithRetry.
 */
using Microsoft.Online.SharePoint.TenantAdministration;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Search.Administration;
using Microsoft.SharePoint.Client.Search.Portability;
using Microsoft.SharePoint.Client.Taxonomy;
using Microsoft.SharePoint.Client.UserProfiles;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RallaVik.DMF.PnpCore.Domain;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.Solutions.Provisioning.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using SiteList = RallaVik.DMF.PnpCore.Domain.PnP.SiteList;
using TermGroup = Microsoft.SharePoint.Client.Taxonomy.TermGroup;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public partial class CsomHelper : CsomHelperBase
    {

        /// <summary>
        /// Only passes the factory to the base class, which stores it as _clientContextFactory for
        /// every method below.
        /// </summary>
        public CsomHelper(IClientContextFactory clientContextFactory) : base(clientContextFactory)
        {
        }

        /// <summary>
        /// Evaluates if the user has the effective permission as defined.
        /// </summary>
        /// <param name="siteUrl">The URL of the SharePoint Site to evaluate</param>
        /// <param name="permissionKind">The SharePoint permission to evaluate for the current user</param>
        /// <returns></returns>
        public bool HasEffectivePermission(string siteUrl, PermissionKind permissionKind)
        {
            // Any failure, including an unreachable site or an access error, ends in the empty
            // catch and gives false, so false cannot tell "no permission" apart from "could not
            // ask".
            try
            {
                using (ClientContext ctx = _clientContextFactory.CreateClient(siteUrl))
                {
                    Web web = ctx.Web;
                    // Only EffectiveBasePermissions is requested, which keeps the single round
                    // trip small.
                    ctx.Load(web, s => s.EffectiveBasePermissions);
                    ctx.ExecuteQuery();
                    // Has tests a single PermissionKind bit against the permission mask the server
                    // returned for the current user.
                    return web.EffectiveBasePermissions.Has(permissionKind);
                }

            }
            catch (Exception) { }
            return false;
        }

        public bool HasOffice365TenantAccess(string adminUrl)
        {
            // Access is judged by whether the Tenant object can be loaded through the admin URL;
            // any exception, whatever its cause, returns false.
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(adminUrl))
                {
                    var site = new Microsoft.Online.SharePoint.TenantAdministration.Tenant(context);
                    context.Load(site);
                    context.ExecuteQuery();
                    return true;
                }
            }
            catch (Exception) { }
            return false;
        }

        internal bool IsTermStoreAdministrator(string adminUrl)
        {
            // Queues the tenant, the default term store and its groups, so one ExecuteQuery either
            // loads them all or fails.
            using (ClientContext adminContext = _clientContextFactory.CreateClient(adminUrl))
            {
                Tenant tenant = new Tenant(adminContext);
                adminContext.Load(tenant);

                TermStore termStore = TaxonomySession.GetTaxonomySession(adminContext).GetDefaultSiteCollectionTermStore();

                TermGroupCollection termGroups = termStore.Groups;
                adminContext.Load(termStore);
                adminContext.Load(termGroups);

                try
                {
                    // A failure here means the term store itself cannot be read, which is reported
                    // as not being an administrator.
                    adminContext.ExecuteQuery();
                }
                catch (Exception exception)
                {
                    return false;
                }

                try
                {
                    // Without any term group there is nothing to test against, so the user is
                    // treated as an administrator.
                    var termGroup = termGroups.FirstOrDefault();
                    if (termGroup == null)
                        return true;
                    // The contributor call runs only to see how the server answers; its outcome is
                    // read through the exception type in the catch blocks below.
                    termGroup.AddContributor("xxxxyyyzzzfffnnn");
                    adminContext.ExecuteQuery();
                }
                catch (ServerException serverException)
                {
                    // An ArgumentException from the server maps to true, while
                    // UnauthorizedAccessException maps to false; any other server error type falls
                    // through to the final true.
                    if (serverException.ServerErrorTypeName.Equals("System.ArgumentException", StringComparison.OrdinalIgnoreCase))
                        return true;
                    else
                    {
                        if (serverException.ServerErrorTypeName.Equals("System.UnauthorizedAccessException", StringComparison.OrdinalIgnoreCase))
                        {
                            return false;
                        }
                    }
                }
                catch (Exception exception)
                {
                    // For non-server exceptions only a message containing "access denied", in any
                    // letter case, yields false; every other message yields true.
                    if (exception.Message.IndexOf(@"access denied", StringComparison.OrdinalIgnoreCase) > -1)
                        return false;
                    return true;
                }

                // Reached when the call succeeds or when a ServerException type matches neither
                // name checked above.
                return true;
            }
        }

        internal List<CsomTermGroup> GetTenantTermGroups(string url)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(url))
                {
                    // The Where filter runs inside the CSOM query, so groups flagged as site
                    // collection groups are left out on the server, and Include fetches only Name
                    // and TermSets for the rest.
                    var termGroups = TaxonomySession.GetTaxonomySession(context).GetDefaultSiteCollectionTermStore().Groups
                        .Include(g => g.Name, g => g.TermSets)
                        .Where(g =>
                    g.IsSiteCollectionGroup == false);
                    // LoadQuery returns a separate enumerable that is filled by the ExecuteQuery
                    // below; it must not be enumerated before that call.
                    var termGroupsResult = context.LoadQuery(termGroups);
                    context.ExecuteQuery();

                    List<CsomTermGroup> csomTermGroups = new List<CsomTermGroup>();
                    // Each group becomes a CsomTermGroup with one CsomTermSet added per term set,
                    // in the order the server returned them.
                    foreach (var tg in termGroupsResult)
                    {
                        CsomTermGroup ctg = new CsomTermGroup(tg);
                        foreach (var ts in tg.TermSets)
                        {
                            ctg.AddTermSet(new CsomTermSet(ts));
                        }
                        csomTermGroups.Add(ctg);
                    }
                    return csomTermGroups;
                }
            }
            catch (Exception exception)
            {
                // Any failure, including one inside the wrapper constructors, is rethrown as
                // ProvisioningException prefixed with the method name and URL, keeping the
                // original as the inner exception.
                var errorText = MethodBase.GetCurrentMethod().Name + "(url:'" + url + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        /// <exception cref="ProvisioningException"></exception>
        internal bool GetSiteCollectionTermGroup(string url, out CsomTermGroup csomTermGroup)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(url))
                {
                    // The false argument is the createIfMissing flag, so a site collection without
                    // its own term group gets none created here.
                    TermGroup siteCollectionGroup = TaxonomySession.GetTaxonomySession(context).GetDefaultSiteCollectionTermStore().GetSiteCollectionGroup(context.Site, false);
                    context.Load(siteCollectionGroup, group => group.Name, group => group.TermSets, group => group.IsSiteCollectionGroup);
                    context.ExecuteQuery();
                    //  Get rid of the NullReferenceException when the result of Get.ServerObjectIsNull is null.
                    if (siteCollectionGroup == null || siteCollectionGroup.ServerObjectIsNull == null || siteCollectionGroup.ServerObjectIsNull.Value)
                    {
                        // When there is no group, the out value is an empty CsomTermGroup rather
                        // than null, and the method returns false.
                        csomTermGroup = new CsomTermGroup();
                        return false;
                    }
                    if (siteCollectionGroup.IsSiteCollectionGroup == false)
                    {
                        // This throw sits inside the try, so it reaches callers wrapped a second
                        // time with the method name and URL in front.
                        throw new ProvisioningException("Term Group with name of '" + siteCollectionGroup.Name + "' is not a site collection group.");
                    }
                    // The group and each of its term sets are copied into wrappers before the
                    // context is disposed.
                    csomTermGroup = new CsomTermGroup(siteCollectionGroup);
                    foreach (var ts in siteCollectionGroup.TermSets)
                    {
                        csomTermGroup.AddTermSet(new CsomTermSet(ts));
                    }
                    return true;
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(url:'" + url + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal CsomSite GetSiteCollection(string siteCollectionUrl)
        {
            try
            {
                // Delegates to LoadSiteCollectionWithRetry and only adds the method name and URL
                // to any error it raises.
                return LoadSiteCollectionWithRetry(siteCollectionUrl, true);
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name +
                                              "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal CsomSharePointLibraryVersion GetSharePointServerLibraryVersion(string siteUrl)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    // Nothing is loaded; the empty request still makes a round trip so that
                    // ServerLibraryVersion holds the version reported by the server.
                    context.ExecuteQuery();
                    return new CsomSharePointLibraryVersion(context.ServerLibraryVersion);
                }
            }
            catch (Exception exception)
            {
                // Unlike most methods here, the original exception is not kept; only its message
                // is carried in the text.
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message);
            }
        }

        internal CsomWeb GetWeb(string siteUrl)
        {
            try
            {
                // Delegates to LoadWebWithRetry and only adds the method name and URL to any error
                // it raises.
                return LoadWebWithRetry(siteUrl, true);
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal string GetWebProperties(string siteUrl, bool isOffice365)
        {
            try
            {
                using (ClientContext clientContext = _clientContextFactory.CreateClient(siteUrl))
                {
                    var web = clientContext.Web;
                    // The first round trip loads Language, which the template query below needs as
                    // its argument, so the two ExecuteQuery calls cannot be merged.
                    clientContext.Load(
                        web,
                        w => w.Title,
                        w => w.Description,
                        w => w.Url,
                        w => w.WebTemplate,
                        w => w.Configuration,
                        w => w.Language,
                        w => w.SupportedUILanguageIds,
                        w => w.CustomSiteActionsDisabled,
                        w => w.Navigation,
                        w => w.AllProperties);
                    clientContext.ExecuteQuery();

                    var availableWebTemplates = web.GetAvailableWebTemplates(web.Language, false);
                    clientContext.Load(availableWebTemplates);
                    clientContext.ExecuteQuery();
                    // Builds a plain text report: simple "Name: value" lines, then two fixed-width
                    // tables where {0,-15} pads a value on the right to 15 characters, so a row
                    // reads like " True            False           STS#0    Team site".
                    StringBuilder sbProperties = new StringBuilder();
                    sbProperties.AppendLine("Title: " + web.Title);
                    sbProperties.AppendLine("Description: " + web.Description);
                    sbProperties.AppendLine("URL: " + web.Url);
                    sbProperties.AppendLine("WebTemplate: " + web.WebTemplate);
                    sbProperties.AppendLine(string.Format("Configuration: {0}", web.Configuration));
                    sbProperties.AppendLine(string.Format("Language: {0}", web.Language));
                    // SupportedUILanguageIds are joined with ", ", so LCIDs 1033 and 1044 appear
                    // as "1033, 1044".
                    sbProperties.AppendLine("SupportedUILanguageIds: " + string.Join(", ", web.SupportedUILanguageIds.ToArray()));
                    sbProperties.AppendLine(string.Format("CustomSiteActionsDisabled: {0}", web.CustomSiteActionsDisabled));
                    sbProperties.AppendLine(string.Format("Navigation.UseShared: {0}", web.Navigation.UseShared));
                    // IsNoScriptSite reuses the open context and loaded web; the isOffice365 flag
                    // is passed through to it.
                    bool isNoScriptSite = IsNoScriptSite(clientContext, web, isOffice365);
                    sbProperties.AppendLine(string.Format("IsNoScriptSite: {0}", isNoScriptSite));
                    sbProperties.AppendLine(string.Format("List of available web templates for language {0}", web.Language));
                    sbProperties.AppendLine(string.Format(" {0,-15} {1,-15} {2,-30} Title", "IsRootWebOnly", "IsSubWebOnly", "Name"));
                    foreach (var item in availableWebTemplates)
                    {
                        sbProperties.AppendLine(string.Format(" {0,-15} {1,-15} {2,-30} {3}", item.IsRootWebOnly, item.IsSubWebOnly, item.Name, item.Title));
                    }
                    sbProperties.AppendLine("Property Bag Properties");
                    sbProperties.AppendLine(string.Format(" {0,-40} Value", "Name"));
                    // Each property bag entry is printed with its key padded to 40 characters,
                    // followed by the value's string form.
                    foreach (var item in web.AllProperties.FieldValues)
                    {
                        sbProperties.AppendLine(string.Format(" {0,-40} {1}", item.Key, item.Value));
                    }
                    return sbProperties.ToString();
                }
            }
            catch (Exception exception)
            {
                // Appends the whole exception text, stack trace included, not just the message.
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal CsomList GetListByUrl(string listUrl, string siteUrl, bool throwIfNotFound)
        {
            // A thin pass-through; whether a missing list throws or returns null is decided by
            // throwIfNotFound inside LoadListByUrlWithRetry.
            return LoadListByUrlWithRetry(listUrl, siteUrl, throwIfNotFound);
        }

        internal List<CsomListBase> GetLists(string siteUrl)
        {
            // Only null is rejected here; an empty string is passed on to LoadLists.
            if (siteUrl == null)
                throw new ArgumentNullException(nameof(siteUrl));
            return LoadLists(siteUrl);
        }

        internal void DeleteList(string siteUrl, ComponentDeleteSiteLists deleteSiteListsComponent)
        {
            try
            {
                // Only the first entry of SiteLists is acted on; an empty collection makes First
                // throw, which the catch wraps.
                var theSiteList = deleteSiteListsComponent.SiteLists.First();
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    List list = FindList(context, siteUrl, theSiteList, false);
                    if (list != null)
                    {
                        context.Load(list, l => l.ItemCount);
                        context.ExecuteQuery();
                        // A list is deleted only when it holds no items; a list with items, like a
                        // list that is not found, is left in place without any error.
                        if (list.ItemCount == 0)
                        {
                            list.DeleteObject();
                            // list.Context is the same context opened above, so this sends only
                            // the queued DeleteObject.
                            list.Context.ExecuteQuery();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " +
                                          exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal bool TryFindList(string siteUrl, ComponentFindSiteList findSiteListComponent, out CsomList foundCsomSiteList)
        {
            try
            {
                // These argument checks sit inside the try, so callers receive them as
                // ProvisioningException with the original as the inner exception.
                if (findSiteListComponent == null)
                    throw new ArgumentNullException(nameof(findSiteListComponent));
                if (!findSiteListComponent.SiteLists.Any())
                    throw new ArgumentException("There is no site list in the findSiteListComponent component.", nameof(findSiteListComponent));
                // Only the first site list of the component is searched for.
                var siteList = findSiteListComponent.SiteLists[0];
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    List list = FindList(context, siteUrl, siteList, true);
                    if (list != null)
                    {
                        context.Load(list, l => l.RootFolder, l => l.ParentWebUrl, l => l.Description, l => l.BaseTemplate, l => l.Title);
                        context.ExecuteQuery();
                        // The list is loaded again by URL: the last segment of its root folder
                        // path is appended to the site URL with any trailing slash removed, and
                        // passed to LoadListByUrlWithRetry with throwIfNotFound set to true.
                        var serverRelativeUrl = UrlHelper.GetLastSegment(list.RootFolder.ServerRelativeUrl);
                        foundCsomSiteList = LoadListByUrlWithRetry(siteUrl.TrimEnd('/') + '/' + serverRelativeUrl, siteUrl, true);
                        return true;
                    }
                    // Not finding the list returns false with a null out value rather than
                    // throwing.
                    foundCsomSiteList = null;
                    return false;
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " +
                                          exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal void DeleteListContentTypes(string siteUrl, GenericSiteList siteList, ComponentSiteListsDeleteContentTypes deleteContentTypes)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    // The list is located by title; the true argument asks the loader to throw
                    // when no list with that title exists.
                    List theSiteList = LoadListByTitleWithRetry(context, siteList.Title, true);

                    context.Load(theSiteList, list => list.ContentTypes);
                    context.ExecuteQuery();

                    // Let's create a searchable dictionary of existing content types. Super fast right?
                    var dictionaryOfSiteContentTypes = theSiteList.ContentTypes.ToDictionary(contentType => contentType.Name.ToUpper(), ct => ct);
                    foreach (var contentType in deleteContentTypes.ContentTypes)
                    {
                        // The lookup uses NameHashCode, so a content type is deleted only when
                        // that value matches one of the upper-cased name keys exactly; names with
                        // no match are skipped without error.
                        if (dictionaryOfSiteContentTypes.ContainsKey(contentType.NameHashCode))
                        {
                            dictionaryOfSiteContentTypes[contentType.NameHashCode].DeleteObject();
                        }
                    }

                    // All the DeleteObject calls queued in the loop are sent in this single
                    // request, so they succeed or fail together.
                    context.ExecuteQuery();
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "';listTitle:'" + siteList.Title + "') failed. " +
                                          exception.Message;
                // Only the message text is kept; the original exception is not attached as the
                // inner exception.
                throw new ProvisioningException(errorText);
            }
        }

        internal void DeleteListViews(string siteUrl, GenericSiteList siteList, ComponentSiteListsDeleteViews deleteViews)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    List theList = LoadListByTitleWithRetry(context, siteList.Title, true);

                    context.Load(theList, list => list.Views);
                    context.ExecuteQuery();

                    // Let's create a searchable dictionary of existing views. Super fast right?
                    var dictionaryOfViews = theList.Views.GroupBy(view => view.Title.ToUpper()).ToDictionary(g => g.Key, g => g.First());

                    foreach (var view in deleteViews.Views)
                    {
                        // A view is matched by its TitleHashCode against the upper-cased titles;
                        // unmatched entries are skipped without error.
                        if (dictionaryOfViews.ContainsKey(view.TitleHashCode))
                        {
                            dictionaryOfViews[view.TitleHashCode].DeleteObject();
                        }
                    }

                    // Every queued view deletion goes to the server in this one request.
                    context.ExecuteQuery();
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "';listTitle:'" + siteList.Title + "') failed. " +
                                          exception.Message;
                throw new ProvisioningException(errorText);
            }
        }

        internal void CreateSiteCollection(string adminUrl, GenericSiteCollection siteCollection, PackageContext packageContext)
        {
            try
            {
                using (ClientContext adminContext = _clientContextFactory.CreateClient(adminUrl))
                {
                    Tenant tenant = new Tenant(adminContext);
                    // The template value combines the template name and configuration ID in one
                    // string, and Owner is the decoded login name of the owner on the definition.
                    SiteCreationProperties siteCreationProperties = new SiteCreationProperties()
                    {
                        Url = siteCollection.Url,
                        Title = siteCollection.Title,
                        Template = siteCollection.TemplateNameAndConfigurationID,
                        //  This parameter must be greater than 0 for the value to be set to the site collection.
                        UserCodeMaximumLevel = 50d,
                        //  Europe/Dublin
                        TimeZoneId = siteCollection.TimeZoneId,
                        //  LCID
                        Lcid = siteCollection.Language,
                        //  This parameter must match the ValueInMB parameter returned from tenant.StoragePricingRecommendation for the simple reason
                        //  that the following error will be thrown:
                        //The requested storage size (*** MB) is either invalid or unavailable.
                        //Valid site storage amounts range from *** up to ***.
                        StorageMaximumLevel = siteCollection.StorageInMegabytes,
                        Owner = siteCollection.Owner.DecodedLoginName
                    };
                    // CreateSite only starts a long-running operation on the tenant; the returned
                    // SpoOperation is then polled through IsComplete.
                    SpoOperation spoOperation = tenant.CreateSite(siteCreationProperties);
                    adminContext.Load(tenant);
                    adminContext.Load(spoOperation, i => i.IsComplete);
                    // The first request both submits the creation and returns the operation's
                    // initial IsComplete value.
                    adminContext.ExecuteQuery();

                    int timeWaitedInMilliseconds = 0;
                    // Each pass sleeps 5000 ms, adds 5000 to the counter, then reloads IsComplete.
                    // The limit test is strictly greater than 1800000, so it first trips at
                    // 1805000 ms, after 361 sleeps, at the top of the next pass.
                    while (!spoOperation.IsComplete)
                    {
                        //  Arbitrarily stop waiting if the site has not been created after 30 minutes.
                        //  Wait longer if you need to.
                        //  Looking at Microsoft's JavaScript code to see how they handle the site collection creation,
                        //  SharePoint will execute a polling operation every second asking for the status of
                        //  the site collection creation indefinitely. Even if you navigate away from the page that started
                        //  the site collection creation, the polling operation is running to check for the successful
                        //  creation of the site collection and will refresh the navigation tree to show the site collection
                        //  after it's finished creating, even if it takes hours to do so.  Microsoft's JavaScript code collects the
                        //  results of each recursive polling operation to check for the successful creation of the site collection.

                        //  Unfortunately they don't store the start time of the site collection creation request, so if you want to keep
                        //  the page open for 3 hours to see if the site collection request has finished, you could. However, to avoid issues
                        //  of not tracking the source of the problem, as Microsoft does not specify the nature of the issue beyond
                        //  "it's taking longer than normal", the following code waits 30 minutes per request to create a site collection, per
                        //  package executed.
                        if (timeWaitedInMilliseconds > 1800000)
                        {
                            // Before halting, the current status and state of the new site
                            // collection are read and written to the package diagnostics, so the
                            // log shows where the creation stood.
                            var lastStatus = LoadSiteCollectionStatus(tenant, siteCollection.Url, packageContext);
                            var lastState = LoadSiteCollectionState(tenant, siteCollection.Url, packageContext);
                            packageContext.DiagnosticsAppendLineIndented(
                                MethodBase.GetCurrentMethod().Name +
                                " Halting provisioning. SiteCollection:" + siteCollection.Url + ";status:'" + lastStatus + "';state:" + lastState);
                            // Thrown inside the try, so the catch below wraps it again with the
                            // admin and site collection URLs in front.
                            throw new ProvisioningException("Microsoft has taken longer than 30 minutes to create the site collection. Provisioning halted. Please be aware that Microsoft is still trying to create the site collection. Log into the Office 365 Admin Center to view the status of the site collection.");
                        }
                        Thread.Sleep(5000);
                        timeWaitedInMilliseconds += 5000;
                        // RefreshLoad marks the operation to be loaded again on the next request;
                        // without it IsComplete would keep its old value and the loop would never
                        // end.
                        spoOperation.RefreshLoad();
                        adminContext.ExecuteQuery();
                    }
                }
            }
            catch (Exception exception)
            {
                // Only the message is carried over; the original exception is not attached as the
                // inner exception.
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(adminUrl:'" + adminUrl + "';siteCollectionUrl:'" + siteCollection.Url + "'). " + exception.Message);
            }
        }

        internal void CreateSiteListItem(string siteUrl, GenericSiteList siteList, ComponentSiteListItems siteListItems_Component)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    List list = LoadListByTitleWithRetry(context, siteList.Title, true);
                    var contentTypes = list.ContentTypes;
                    context.Load(contentTypes);
                    context.ExecuteQuery();

                    // Field definitions come from the list's first content type only; a list with
                    // no content types makes First throw, and the catch wraps that error.
                    var fields = contentTypes.First().Fields;
                    context.Load(fields);
                    context.ExecuteQuery();

                    // Items are sent to the server one at a time, so when a later item fails, the
                    // items before it have already been saved.
                    foreach (var itemDef in siteListItems_Component.Items)
                    {
                        ListItemCreationInformation newItem = new ListItemCreationInformation();
                        ListItem item = list.AddItem(newItem);
                        // The field map is rebuilt for every item from the same loaded fields;
                        // keys are upper-cased internal names, and on a duplicate key the first
                        // field seen is kept.
                        Dictionary<string, Field> fieldsDictionary = new Dictionary<string, Field>();
                        foreach (var field in fields)
                        {
                            var fieldKey = field.InternalName.ToUpper();
                            if (!fieldsDictionary.ContainsKey(fieldKey))
                            {
                                fieldsDictionary.Add(fieldKey, field);
                            }
                        }

                        // The item's columns are copied by name and value and handed to
                        // UpdateListItem with the field map, which sets the values on the new item
                        // before this iteration's ExecuteQuery.
                        List<SiteListItemColumn> columns = new List<SiteListItemColumn>();
                        foreach (var column in itemDef.Columns)
                        {
                            columns.Add(new SiteListItemColumn() { Name = column.Name, Value = column.Value });
                        }
                        UpdateListItem(context, item, fieldsDictionary, columns);
                        context.ExecuteQuery();
                    }
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal void ImportSearchConfiguration(string siteUrl, ComponentSearchConfigurations searchConfiguration)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    var configurationPortability = new SearchConfigurationPortability(context);
                    // The owner is set at the SPWeb level, so the configuration is imported into
                    // the web at siteUrl.
                    var owner = new SearchObjectOwner(context, SearchObjectLevel.SPWeb);
                    configurationPortability.ImportSearchConfiguration(owner, searchConfiguration.ToXml());
                    // The import is only queued; it runs together with the warnings load in the
                    // single ExecuteQuery that follows.
                    context.Load(configurationPortability, s => s.ImportWarnings);
                    context.ExecuteQuery();
                    var importWarnings = configurationPortability.ImportWarnings;
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal void CreateList(string siteUrl, ComponentSiteLists siteListComponent, SiteList siteList, GenericSiteList genericSiteList, PackageContext packageContext)
        {
            // Values from the generic definition are merged into siteList before validation, so
            // the check below applies to the merged result.
            if (genericSiteList != null)
            {
                siteList.Merge(genericSiteList);
            }
            string validateErrorText;
            if (!siteList.IsValid(out validateErrorText))
            {
                // A failed validation throws ArgumentException with the message from IsValid,
                // before any call is made to SharePoint.
                throw new ArgumentException(validateErrorText);
            }
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                // Existence is checked once, without retry, in a context that is disposed before
                // creation starts, so a list with the same title made in between is not detected
                // here.
                if (LoadListByTitleWithoutRetry(context, siteList.Title) != null)
                {
                    throw new ProvisioningException("Unable to create the list titled '" + siteList.Title + "' as it already exists in the site '" + siteUrl + "'");
                }
            }
            // The CreateList overload taking only the URL and definition is run through
            // RetryHelper with a count of 5, and only then are the remaining settings applied as a
            // Create operation.
            RetryHelper.Execute(() => CreateList(siteUrl, siteList), 5, true);
            UpdateListWithRetry(ListOperationType.Create, siteUrl, siteListComponent, siteList, packageContext);
        }

        internal void UpdateList(CsomList existingSiteList, ComponentSiteLists siteListComponent, SiteList siteList, PackageContext packageContext)
        {
            string siteUrl = existingSiteList.GetSiteUrl();
            using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
            {
                // The existing list is reloaded by title in a context that closes before the
                // update, so only its BaseTemplate and Title are carried forward.
                var list = LoadListByTitleWithRetry(context, existingSiteList.Title, true);

                // A definition that uses the template type hash tag takes the existing list's
                // BaseTemplate, so the comparison below then always matches.
                if (siteList.ContainsTemplateTypeHashTag())
                {
                    siteList.TemplateType = list.BaseTemplate.ToString();
                }

                // The definition's template type, converted to an integer, must equal the existing
                // list's BaseTemplate; for example a list with BaseTemplate 101 cannot be updated
                // from a definition whose TemplateType is "100".
                if (list.BaseTemplate != siteList.GetTemplateTypeInt())
                {
                    throw new ArgumentException($"{MethodBase.GetCurrentMethod().Name} existing list with '{list.Title}' Title has a '{list.BaseTemplate}' template type id which does not match the '{siteList.TemplateType}' TemplateType in PnP");
                }
                // The title is taken from the existing list so that UpdateListWithRetry finds the
                // same list even if the definition's title differs, for example in letter case.
                siteList.Title = list.Title;
            }
            UpdateListWithRetry(ListOperationType.Update, siteUrl, siteListComponent, siteList, packageContext);
        }

        /// <summary>
        /// Evaluates if the current user is the site collection administrator for the specified site collection.
        /// </summary>
        /// <param name="siteCollectionUrl">The URL of the site collection to test</param>
        /// <returns></returns>
        internal bool IsSiteCollectionAdministrator(string siteCollectionUrl)
        {
            try
            {
                // Unlike HasEffectivePermission, a failure here is rethrown rather than treated as
                // false.
                using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
                {
                    // The answer comes from the root web's CurrentUser, so it reflects the
                    // identity the factory's context uses.
                    Web web = context.Site.RootWeb;
                    context.Load(web, w => w.CurrentUser);
                    context.ExecuteQuery();
                    return web.CurrentUser.IsSiteAdmin;
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        /// <summary>
        /// Adds the user as identified by decodedLoginName as the site collection administrator for the specified site collection
        /// </summary>
        /// <param name="adminUrl">The URL of the tenant admin site</param>
        /// <param name="url">The URL of the site collection</param>
        /// <param name="administratorDecodedLoginName">The login name of the site collection administrator to add</param>
        internal void AddSiteCollectionAdministrator(string adminUrl, string url, string administratorDecodedLoginName)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(adminUrl))
                {
                    Tenant tenant = new Tenant(context);
                    // The tenant load and the SetSiteAdmin call are sent in the same request; the
                    // true argument adds the account as administrator of the site collection at
                    // url.
                    context.Load(tenant);
                    tenant.SetSiteAdmin(url, administratorDecodedLoginName, true);
                    context.ExecuteQuery();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(adminUrl:'" + adminUrl + "', account='" + administratorDecodedLoginName + "') failed. " + exception.Message, exception);
            }
        }

        /// <summary>
        /// Grants the current user full control permissions to the specified site collection
        /// </summary>
        /// <param name="siteCollectionUrl">The URL to the site collection</param>
        /// <param name="packageContext">The current package context</param>
        internal void GrantUserFullControlToSiteCollection(string siteCollectionUrl, PackageContext packageContext)
        {
            var decodedLoginName = packageContext.CurrentUser.DecodedLoginName;
            try
            {
                // The call is logged to the package diagnostics before any request is made, so the
                // log entry appears even when the grant fails.
                packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl='" + siteCollectionUrl + "',decodedLoginName='" + decodedLoginName + "')");
                using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
                {
                    // EnsureUser gets its own round trip so that the user exists in the site
                    // before the role assignment refers to it.
                    User user = context.Web.EnsureUser(decodedLoginName);
                    context.ExecuteQuery();
                    RoleDefinitionBindingCollection roleDefinitionBindings = new RoleDefinitionBindingCollection(context);
                    // RoleType.Administrator selects the web's Full Control role definition, which
                    // is then bound to the user on the web of the site collection URL.
                    roleDefinitionBindings.Add(context.Web.RoleDefinitions.GetByType(RoleType.Administrator));
                    context.Web.RoleAssignments.Add(user, roleDefinitionBindings);
                    context.ExecuteQuery();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "', decodedLoginName='" + decodedLoginName + "') failed. " + exception.Message, exception);
            }
        }

        internal void AddSiteToHubSite(string adminUrl, string siteUrl, string hubSiteUrl, PackageContext packageContext)
        {
            try
            {
                packageContext.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "',hubSite='" + hubSiteUrl + "')");
                using (ClientContext context = _clientContextFactory.CreateClient(adminUrl))
                {
                    Tenant tenant = new Tenant(context);
                    // Connecting the site to the hub is a tenant-level call, so the context is
                    // opened on the admin URL instead of the site URL.
                    tenant.ConnectSiteToHubSite(siteUrl, hubSiteUrl);
                    context.ExecuteQuery();
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(adminUrl:'" + adminUrl + "', siteUrl='" + siteUrl + "'), hubSiteUrl='" + hubSiteUrl + "') failed. " + exception.Message, exception);
            }
        }

        internal CsomUser GetCurrentUser(string webAppUrl)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(webAppUrl))
                {
                    Web web = context.Site.RootWeb;
                    context.Load(web, s => s.CurrentUser);
                    context.ExecuteQuery();
                    // A blank login name is treated as a failure; the throw is inside the try, so
                    // it reaches the caller prefixed with "GetCurrentUser(webAppUrl:'...')
                    // failed.".
                    if (string.IsNullOrWhiteSpace(web.CurrentUser.LoginName))
                        throw new ProvisioningException("Unable to determine the current user's login name.");
                    return new CsomUser(web.CurrentUser);
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(webAppUrl:'" + webAppUrl + "') failed. " + exception.Message, exception);
            }
        }

        public string GetLoginName(string webAppUrl)
        {
            try
            {
                // Failures are wrapped twice, so a blank login gives a message such as
                // "GetLoginName(webAppUrl:'x') failed. GetCurrentUser(webAppUrl:'x') failed.
                // Unable to determine the current user's login name.".
                return GetCurrentUser(webAppUrl).LoginName;
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(webAppUrl:'" + webAppUrl + "') failed. " + exception.Message, exception);
            }
        }

        internal bool SharePointOnlineUserProfileExists(string webApplicationUrl, string accountName)
        {
            try
            {
                using (ClientContext clientContext = _clientContextFactory.CreateClient(webApplicationUrl))
                {
                    PeopleManager peopleManager = new PeopleManager(clientContext);
                    PersonProperties personProperties = peopleManager.GetPropertiesFor(accountName);
                    clientContext.Load(personProperties);
                    clientContext.ExecuteQuery();
                    // A profile counts as existing only when the server returned a non-null
                    // object, ServerObjectIsNull holds false rather than no value, and AccountName
                    // is not blank; every other case gives false.
                    if (personProperties != null && personProperties.ServerObjectIsNull.HasValue && !personProperties.ServerObjectIsNull.Value)
                    {
                        return !string.IsNullOrWhiteSpace(personProperties.AccountName);
                    }
                    return false;
                }
            }
            catch (Exception exception)
            {
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(webApplicationUrl:'" + webApplicationUrl +
                                 "', accountName:'" + accountName +
                                 "') failed. " + exception.Message, exception);
            }
        }

        internal void CreateSite(bool isOffice365, string parentSiteUrl, GenericSite genericSite, bool inheritPermissions, bool inheritNavigation, PackageContext packageContext)
        {
            try
            {
                // The site is created with RetryHelper using a count of 7, and the parent's web
                // template is then read the same way.
                RetryHelper.Execute(() => CreateSiteBase(isOffice365, parentSiteUrl, genericSite, inheritPermissions, inheritNavigation, packageContext), 7, true);
                // The template checked is the parent site's template, not the new site's; a blank
                // result stops the method.
                var presumedParentSiteWebTemplate = RetryHelper.Execute(() => GetSiteWebTemplate(parentSiteUrl, packageContext), 7, true);
                if (string.IsNullOrWhiteSpace(presumedParentSiteWebTemplate))
                {
                    throw new ProvisioningException("Failed to retrieve the web template of the parent site");
                }
                if (isOffice365)
                {
                    //  Initially we wrote the code to execute this reset of site permissions only for TeamSite type sites. However
                    //  immediately after creating Communication Site collections, we get the error
                    //  Microsoft.SharePoint.Client.ServerUnauthorizedAccessException: Access denied. You do not have permission to perform this action or access this resource.
                    //and the site collection is only created in SharePoint Admin if we execute the code to reset the site permissions.
                    //  Since the designated site templates being applied include these groups, that specific error will be ignored that
                    //  will undoubtedly result from applications that include these groups in the site template, and not throw an error
                    //  thereby ignoring the inheritance of site permissions.
                    //  https://docs.microsoft.com/en-us/previous-versions/office/sharepoint-server/jj246269(v%3Doffice.15)?redirectedfrom=MSDN
                    if (SharePointHelper.IsMicrosoftTeamsSite(presumedParentSiteWebTemplate) ||
                        SharePointHelper.IsCommunicationsSite(presumedParentSiteWebTemplate))
                    {
                        // Permission inheritance on the new site is reset, with a count of 10,
                        // only for Office 365 when the parent is a Teams or communication site;
                        // every other case leaves the new site's permissions as created.
                        RetryHelper.Execute(() => ReinheritSitePermissions(genericSite.Url, packageContext), 10, true);
                    }
                }
            }
            catch (Exception exception)
            {
                var errorText = string.Format("{0}(isOffice365:{1};parent_SiteUrl:'{2}';{3}inheritPermissions:{4};inheritNavigation:{5}) failed. {6}",
                    MethodBase.GetCurrentMethod().Name,
                    isOffice365,
                    parentSiteUrl,
                    genericSite.GenericSite_ToString(),
                    inheritPermissions,
                    inheritNavigation,
                    exception.Message);
                throw new ProvisioningException(errorText, exception);
            }
        }

        public string GetSiteWebTemplate(string siteUrl, PackageContext packageContext = null)
        {
            try
            {
                // packageContext is optional; with null, no diagnostics line is written.
                packageContext?.DiagnosticsAppendLineIndented(MethodBase.GetCurrentMethod().Name + "(siteUrl='" + siteUrl + "')");
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    var web = context.Web;
                    context.Load(web, w => w.WebTemplate);
                    context.ExecuteQuery();
                    return web.WebTemplate;
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        internal string GetListServerRelativeUrl(string siteUrl, GenericSiteList siteList)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteUrl))
                {
                    List list = LoadListByTitleWithRetry(context, siteList.Title, true);
                    // Loading RootFolder fills its ServerRelativeUrl, which is the value returned.
                    context.Load(list.RootFolder);
                    context.ExecuteQuery();
                    return list.RootFolder.ServerRelativeUrl;
                }
            }
            catch (Exception exception)
            {
                // siteList?.Title keeps the error text buildable when siteList is null; in that
                // case the try fails on siteList.Title, and this catch still produces a message.
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "',siteList.Title:'" + siteList?.Title + "') failed. " + exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }

        private void UpdateContentTypeDocumentTemplate(ClientContext context, Microsoft.SharePoint.Client.ContentType contentType, string ctsFolderServerRelativePath, SiteContentType contentTypeDef, string payloadSourceDirectory)
        {
            // The path cannot be blank because the content type's folder path is built from it
            // below.
            if (string.IsNullOrWhiteSpace(ctsFolderServerRelativePath))
            {
                throw new ArgumentNullException(nameof(ctsFolderServerRelativePath));
            }
            // The folder is the content type's own folder under the given path, for example
            // "/sites/a/_cts/" and "Invoice" give "/sites/a/_cts/Invoice".
            var folderServerRelativeUrl = ctsFolderServerRelativePath.TrimEnd('/') + '/' + contentType.Name;
            Folder contentTypeFolder = context.Web.GetFolderByServerRelativeUrl(folderServerRelativeUrl);
            context.Load(contentTypeFolder);
            try
            {
                // The folder must load before the upload; a missing folder stops the method here
                // with the folder path named in the error.
                context.ExecuteQuery();
            }
            catch (Exception exception)
            {
                throw new ProvisioningException("Loading the '" + folderServerRelativeUrl + "' folder for content type '" + contentType.Name + "' failed.", exception);
            }

            SiteListContentFile documentTemplateFile;
            // When TryUploadPayloadFile returns false, the content type is left unchanged and the
            // method returns without error.
            if (TryUploadPayloadFile(contentTypeFolder, payloadSourceDirectory, contentTypeDef.DocumentTemplate, out documentTemplateFile))
            {
                // The template URL is the folder plus the uploaded file's name with extension, for
                // example "/sites/a/_cts/Invoice/template.docx".
                var documentTemplateServerRelativeUrl = folderServerRelativeUrl.TrimEnd('/') + "/" +
                                                        documentTemplateFile.NamePlusExtension;
                try
                {
                    contentType.DocumentTemplate = documentTemplateServerRelativeUrl;
                    // Update(false) does not push the change down to content types that inherit
                    // from this one.
                    contentType.Update(false);
                    context.ExecuteQuery();
                }
                catch (Exception exception)
                {
                    throw new ProvisioningException("Failed to set the Document Template for content type '" + contentType.Name + "' to the URL '" + documentTemplateServerRelativeUrl + "'. " + exception.Message);
                }
            }
        }

        internal void ValidateSiteCollectionBuiltInSiteColumns(string siteCollectionUrl, List<GenericSiteColumn> required_SiteColumns, PackageContext packageContext)
        {
            try
            {
                using (ClientContext context = _clientContextFactory.CreateClient(siteCollectionUrl))
                {
                    // AvailableFields includes site columns inherited from parent webs as well as
                    // those defined on the web itself.
                    var availableFields = context.Web.AvailableFields;
                    context.Load(availableFields);
                    context.ExecuteQuery();

                    Dictionary<string, Microsoft.SharePoint.Client.Field> siteColumns = new Dictionary<string, Microsoft.SharePoint.Client.Field>();
                    foreach (var field in availableFields)
                    {
                        // Keys are internal names compared case-sensitively, unlike the
                        // upper-cased keys used elsewhere in this class.
                        var key = field.InternalName;
                        if (siteColumns.ContainsKey(key))
                        {
                            // A duplicate internal name is only written to the diagnostics; the
                            // first field with that name is kept and processing continues.
                            packageContext.DiagnosticsAppendLine($"Duplicate site column encountered in {MethodBase.GetCurrentMethod().Name}(siteCollectionUrl: '{siteCollectionUrl}').");
                            packageContext.DiagnosticsAppendLine(field.InternalName);
                        }
                        else
                        {
                            siteColumns.Add(key, field);
                        }
                    }
                    // Stops at the first required column that is missing and names it by Title;
                    // the catch then adds the method name and URL in front.
                    foreach (var required_SiteColumn in required_SiteColumns)
                    {
                        if (!siteColumns.ContainsKey(required_SiteColumn.InternalName))
                        {
                            throw new ProvisioningException("Unable to proceed, the site collection is missing the '" + required_SiteColumn.Title + "' site column.");
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                var errorText = MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " +
                                          exception.Message;
                throw new ProvisioningException(errorText, exception);
            }
        }
    }
}
