using System.Threading.Tasks;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Models;
using RallaVik.DMF.Interop.Utilities;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static partial class RestRequests
    {
        /// <summary>
        /// How many items of the list have an id from fromId on, at most one batch (5000); 5000 when the count
        /// cannot be read.
        /// </summary>
        internal static async Task<int> GetRowLimit(string webUrl, string listTitle, int fromId)
        {
            webUrl = webUrl.TrimEnd('/');
            var endpointUri = $"{webUrl}/_api/web/lists/getByTitle('{DMFUrlUtility.EscapeAndEncodeUrlComponent(listTitle)}')/items?$filter=Id ge {fromId}&$top=5000&$select=Id";
            var results = await RequestHelper.GetAsync<Results<ListItem>>(webUrl, endpointUri);
            return results?.results?.Count ?? 5000;
        }
    }
}
