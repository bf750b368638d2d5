// Stand-in for Microsoft.SharePoint.ApplicationPages.ClientPickerQuery (SharePoint CSOM, not served here): the people
// picker searches the users of the in-memory farm's site collection (the farm holds no groups).
using System;
using System.Linq;
using System.Web;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Utilities;

namespace Microsoft.SharePoint.ApplicationPages.ClientPickerQuery
{
    public class ClientPeoplePickerQueryParameters
    {
        public bool AllowEmailAddresses { get; set; }
        public bool AllowMultipleEntities { get; set; }
        public bool AllowOnlyEmailAddresses { get; set; }
        public bool AllUrlZones { get; set; }
        public int MaximumEntitySuggestions { get; set; }
        public PrincipalType PrincipalType { get; set; }
        public PrincipalSource PrincipalSource { get; set; }
        public string QueryString { get; set; }
        public Guid WebApplicationID { get; set; }
        public int SharePointGroupID { get; set; }
        public UrlZone UrlZone { get; set; }
        public bool UrlZoneSpecified { get; set; }
    }

    public static class ClientPeoplePickerWebServiceInterface
    {
        /// <summary>The matching users as the server's JSON array of picker entities.</summary>
        public static ClientResult<string> ClientPeoplePickerSearchUser(ClientRuntimeContext context, ClientPeoplePickerQueryParameters queryParams)
        {
            string query = queryParams.QueryString ?? string.Empty;
            var users = (queryParams.PrincipalType & PrincipalType.User) == 0 ? Enumerable.Empty<User>()
                : (InMemoryFarm.FindSite(context.Url)?.RootWeb?.SiteUsers ?? Enumerable.Empty<User>())
                    .Where(u => new[] { u.LoginName, u.Title, u.Email }.Any(v => v != null && v.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0))
                    .Take(queryParams.MaximumEntitySuggestions > 0 ? queryParams.MaximumEntitySuggestions : int.MaxValue);
            string Json(string value) => HttpUtility.JavaScriptStringEncode(value ?? string.Empty, true);
            return new ClientResult<string>("[" + string.Join(",", users.Select(u => "{\"Key\":" + Json(u.LoginName) + ",\"DisplayText\":" + Json(u.Title)
                + ",\"IsResolved\":true,\"Description\":" + Json(u.Email) + ",\"EntityType\":\"User\",\"EntityData\":{\"Title\":" + Json(u.Title)
                + ",\"Email\":" + Json(u.Email) + "},\"MultipleMatches\":[],\"ProviderName\":\"Tenant\",\"ProviderDisplayName\":\"Tenant\"}")) + "]");
        }
    }
}

namespace Microsoft.SharePoint.Client
{
    public enum UrlZone
    {
        Default = 0,
        Intranet = 1,
        Internet = 2,
        Custom = 3,
        Extranet = 4
    }
}
