/*
 * Creates a SharePoint email alert for the current user on a whole list or on one item through the
 * client object model. CreateAlertAsync loads the list and current user, fetches the item when one
 * is named, and then hands the request data to helpers. The helpers map service enums to client
 * enums, build a properties dictionary and compose a CAML filter string from small fragments. User
 * names and paths are escaped for XML before they are embedded in the filter. Any exception raised
 * while building or sending the alert is traced and reported as false rather than rethrown.
 */
using UrlUtility = DMFUtilities.UrlUtility;
using Trace = DMFUtilities.Trace;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using User = Microsoft.SharePoint.Client.User;
using AlertFrequency = Microsoft.SharePoint.Client.AlertFrequency;

namespace RallaVik.DMF.LocalService.Alerting
{
    internal static class AlertCreation
    {
        /// <summary>
        /// Needs two or three server round trips: list and user first, the item only when ItemId is
        /// positive, and a last one to commit the alert. The result is true only once that last
        /// commit succeeds.
        /// </summary>
        public static async Task<bool> CreateAlertAsync(string webUrl, AlertData alertData)
        {
            try
            {
                using (var context = new miveRenClientContext(webUrl))
                {
                    var list = context.Web.Lists.GetById(alertData.ListId);
                    context.Load(list);

                    var user = context.Web.CurrentUser;
                    // Title is loaded here because the filter built below embeds the user's name,
                    // and Alerts is the collection the new alert is added to.
                    context.Load(user, u => u.Alerts, u => u.Title);
                    await context.ExecuteQueryAsync();

                    // Strips both slash ends, so a server-relative result of "/sites/a/Docs/f/"
                    // becomes "sites/a/Docs/f", the form the folder filter and filterpath expect.
                    var relativePath = UrlUtility.GetServerRelativeUrlFromUrl(alertData.FullItemPath).TrimStart('/').TrimEnd('/');

                    var myNewAlert = CreateAlertCreationInformation(alertData, user.Title, relativePath);
                    myNewAlert.List = list;

                    // An ItemId of zero or less means a list-level alert: no item is fetched and
                    // Item stays unset.
                    if (alertData.ItemId > 0)
                    {
                        var item = list.GetItemById(alertData.ItemId);
                        context.Load(item);
                        await context.ExecuteQueryAsync();
                        myNewAlert.Item = item;
                    }
                 
                    
                    myNewAlert.User = user;
                    user.Alerts.Add(myNewAlert);
                    user.Update();

                    // Add and Update travel in this single request; a server rejection throws here
                    // and ends in the catch, so false is returned.
                    await context.ExecuteQueryAsync();

                    return true;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Failed to create alert using webUrl '{webUrl}': {ex}");
                return false;
            }
        }

        /// <summary>
        /// Libraries get AlertType.List and every other item type gets AlertType.Item. Delivery is
        /// email only, the status is on and AlwaysNotify is off. The frequency and event type
        /// mappers throw on unmapped values, and CreateAlertAsync's catch turns that into false.
        /// </summary>
        private static AlertCreationInformation CreateAlertCreationInformation(AlertData alertData, string userName, string serverRelativeUrl)
        {
            return new AlertCreationInformation
                       {
                           AlertFrequency = GetAlertFrequency(alertData.Frequency),
                           AlertTime = alertData.Time,
                           AlwaysNotify = false,
                           DeliveryChannels = AlertDeliveryChannel.Email,
                           EventType = GetAlertEventType(alertData.TriggerType),
                           AlertTemplateName = "SPAlertTemplateType.DocumentLibrary",
                           Filter = GetAlertFilterAsString(alertData, userName, serverRelativeUrl),
                           Status = AlertStatus.On,
                           Title = alertData.Title,
                           Properties = GetAlertProperties(alertData, serverRelativeUrl),
                           AlertType = alertData.ItemType == AlertItem.Library ? AlertType.List : AlertType.Item
                       };
        }

        /// <summary>
        /// eventtypeindex is "-1" for libraries and the trigger's integer value otherwise.
        /// filterpath is added only for items, with a trailing slash, so "sites/a/Docs/f" becomes
        /// "sites/a/Docs/f/". viewid is added only when a view id is given.
        /// </summary>
        private static System.Collections.Generic.Dictionary<string, string> GetAlertProperties(AlertData alertData, string serverRelativeUrl)
        {
            var properties = new System.Collections.Generic.Dictionary<string, string>
                         {
                             {"filterindex", ((int) alertData.FilterIndex).ToString()},
                             {"defaultitemopen", "Browser"},
                             {"siteurl", alertData.RootServerUrl.TrimEnd('/') },
                             {"eventtypeindex",  alertData.ItemType == AlertItem.Library ? "-1" : ((int)alertData.TriggerType).ToString()}
                         };
            if (alertData.ItemType == AlertItem.Item)
            {
                properties.Add("filterpath", serverRelativeUrl + "/");
            }
            
            if (!string.IsNullOrEmpty(alertData.ViewId))
            {
                properties.Add("viewid", alertData.ViewId);
            }

            return properties;
        }

        /// <summary>
        /// Returns a full Query element or an empty string. For libraries the user condition stands
        /// alone. For other item types it is joined with the folder URL filter under And, so it
        /// only applies at or below the target path. FilterIndex values with no case give an empty
        /// filter.
        /// </summary>
        private static string GetAlertFilterAsString(AlertData alertData, string userName, string serverRelativeUrl)
        {
            var urlFilter = GetFolderUrlFilter(serverRelativeUrl);
            // A null or empty name passes through unchanged; any other name is escaped so
            // characters such as & or < cannot break the CAML markup.
            userName = string.IsNullOrEmpty(userName) ? userName : DMFUtilities.StringUtils.EscapeToXmlSafe(userName);

            switch (alertData.FilterIndex)
            {
                case AlertFilter.SomeoneElseChangedDocument:
                    // This filter only scopes by path, so for a library it is empty and the alert
                    // is unfiltered.
                    return alertData.ItemType == AlertItem.Item 
                        ? $"<Query>{urlFilter}</Query>" 
                        : string.Empty;
                case AlertFilter.DocumentCreatedByMe:
                    // DocumentCreatedByMe uses the condition that the new editor is not the user.
                    string someoneElseChangedDocumentFilter = GetSomeoneElseChangedDocumentFilter(userName);
                    return alertData.ItemType == AlertItem.Library
                        ? $"<Query>{someoneElseChangedDocumentFilter}</Query>"
                        : $"<Query><And>{urlFilter}{someoneElseChangedDocumentFilter}</And></Query>";
                case AlertFilter.DocumentCreatedByMeModifiedByOtherPeople:
                    string someoneElseChangedDocumentCreatedByMeFilter = GetSomeoneElseChangedDocumentCreatedByMeFilter(userName);
                    return alertData.ItemType == AlertItem.Library
                        ? $"<Query>{someoneElseChangedDocumentCreatedByMeFilter}</Query>"
                        : $"<Query><And>{urlFilter}{someoneElseChangedDocumentCreatedByMeFilter}</And></Query>";
                case AlertFilter.DocumentModifiedByMe:
                    string someoneElseChangedDocumentModifiedByMeFilter = GetSomeoneElseChangedDocumentModifiedByMeFilter(userName);
                    return alertData.ItemType == AlertItem.Library
                        ? $"<Query>{someoneElseChangedDocumentModifiedByMeFilter}</Query>"
                        : $"<Query><And>{urlFilter}{someoneElseChangedDocumentModifiedByMeFilter}</And></Query>";
                case AlertFilter.ViewChanges:
                    var viewFilter = GetViewFilterFromViewQuery(alertData.ViewQuery);
                    // If the view query yields no Where condition, the whole filter is empty, and
                    // for items this drops the folder scoping as well.
                    if (string.IsNullOrEmpty(viewFilter)) return string.Empty;
                    return alertData.ItemType == AlertItem.Library
                        ? $"<Query>{viewFilter}</Query>" 
                        : $"<Query><And>{urlFilter}{viewFilter}</And></Query>";
            }

            return string.Empty;
        }

        /// <summary>
        /// Matches the path itself or anything beneath it. The trailing slash in BeginsWith keeps
        /// "sites/a/Docs/f" from matching a sibling "sites/a/Docs/f2".
        /// </summary>
        private static string GetFolderUrlFilter(string serverRelativeUrl)
        {
            var escapedServerRelativeUrl = DMFUtilities.StringUtils.EscapeToXmlSafe(serverRelativeUrl);
            return $"<Or><Eq><FieldRef Name=\"ItemFullUrl\"/><Value type=\"string\">{escapedServerRelativeUrl}</Value></Eq><BeginsWith><FieldRef Name=\"ItemFullUrl\"/><Value type=\"string\">{escapedServerRelativeUrl}/</Value></BeginsWith></Or>";
        }

        /// <summary>
        /// Fires when the editor before the change was the user and the editor after it is someone
        /// else.
        /// </summary>
        private static string GetSomeoneElseChangedDocumentModifiedByMeFilter(string userName)
        {
            return $"<And><Eq><Value type=\"string\">{userName}</Value><FieldRef name=\"Editor/Old\"/></Eq><Neq><Value type=\"string\">{userName}</Value><FieldRef name=\"Editor/New\"/></Neq></And>";
        }

        /// <summary>
        /// Fires when the user is the author in either the old or new values and the new editor is
        /// someone else.
        /// </summary>
        private static string GetSomeoneElseChangedDocumentCreatedByMeFilter(string userName)
        {
            return $"<And><Or><Eq><Value type=\"string\">{userName}</Value><FieldRef name=\"Author/New\"/></Eq><Eq><Value type=\"string\">{userName}</Value><FieldRef name=\"Author/Old\"/></Eq></Or><Neq><Value type=\"string\">{userName}</Value><FieldRef name=\"Editor/New\"/></Neq></And>";
        }

        /// <summary>
        /// Fires when the new editor is anyone other than the user.
        /// </summary>
        private static string GetSomeoneElseChangedDocumentFilter(string userName)
        {
            return $"<Neq><Value type=\"string\">{userName}</Value><FieldRef name=\"Editor/New\"/></Neq>";
        }

        /// <summary>
        /// Parses the view query through ViewQueryHelper, takes the first Where element and
        /// serializes its first child without whitespace.
        /// </summary>
        private static string GetViewFilterFromViewQuery(string viewQuery)
        {
            if (string.IsNullOrEmpty(viewQuery))
                return string.Empty;

            try
            {
                var where = ViewQueryHelper.GetViewQueryDocument(viewQuery).Descendants("Where").FirstOrDefault();
                // A Where element with no child gives null through the null-conditional; the
                // caller's IsNullOrEmpty check treats that the same as an empty string.
                return where != null ? where.Elements().FirstOrDefault()?.ToString(SaveOptions.DisableFormatting) : string.Empty;
            }
            catch (Exception ex)
            {
                // A view query that cannot be parsed is traced and yields no filter instead of
                // failing alert creation.
                Trace.WriteError($"Exception occurred when trying to get filter from view query: '{viewQuery}': {ex}");
                return string.Empty;
            }
        }

        /// <summary>
        /// Converts the service frequency to the client AlertFrequency, for example Immediately to
        /// Immediate. Any other value throws ArgumentOutOfRangeException.
        /// </summary>
        private static AlertFrequency GetAlertFrequency(ServiceTypes.AlertFrequency frequency)
        {
            switch (frequency)
            {
                case ServiceTypes.AlertFrequency.Immediately:
                    return AlertFrequency.Immediate;
                case ServiceTypes.AlertFrequency.Daily:
                    return AlertFrequency.Daily;
                case ServiceTypes.AlertFrequency.Weekly:
                    return AlertFrequency.Weekly;
                default:
                    throw new ArgumentOutOfRangeException(nameof(frequency), frequency, null);
            }
        }

        /// <summary>
        /// Maps each service trigger to the matching client event type, for example
        /// WhenExistingItemsAreEdited to Modify. Any other value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        private static AlertEventType GetAlertEventType(AlertTrigger trigger)
        {
            switch (trigger)
            {
                case AlertTrigger.WhenAnythingChanges:
                    return AlertEventType.All;
                case AlertTrigger.WhenNewItemsAreAdded:
                    return AlertEventType.Add;
                case AlertTrigger.WhenExistingItemsAreEdited:
                    return AlertEventType.Modify;
                case AlertTrigger.WhenItemsAreDeleted:
                    return AlertEventType.Delete;
                case AlertTrigger.WhenDiscussionsAreUpdated:
                    return AlertEventType.Discussion;
                default:
                    throw new ArgumentOutOfRangeException(nameof(trigger), trigger, null);
            }
        }
    }
}
