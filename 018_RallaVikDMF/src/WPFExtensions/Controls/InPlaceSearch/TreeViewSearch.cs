using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;

namespace RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch
{
    /// <summary>
    /// The tree's in-place search: sites and libraries of the selected node's server whose names
    /// match, below the selected node unless the whole tenant is searched.
    /// </summary>
    public static class TreeViewSearch
    {
        public static async Task<List<SearchResult>> GetSearchResultsAsync(string searchText, TreeItemVM selectedItem, bool searchTenant)
        {
            var server = selectedItem?.WebAppUrl;
            if (string.IsNullOrWhiteSpace(server) || string.IsNullOrWhiteSpace(searchText))
            {
                return new List<SearchResult>();
            }

            var scope = searchTenant || string.IsNullOrWhiteSpace(selectedItem.Path) ? string.Empty : selectedItem.Path.TrimEnd('/');
            List<SiteSearchResult> hits = null;
            await Task.Run(() => LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => hits = proxy.SearchSiteTree(server, searchText, true)));

            return (hits ?? new List<SiteSearchResult>())
                .Where(h => scope.Length == 0 || (h.URL ?? string.Empty).StartsWith(scope, System.StringComparison.OrdinalIgnoreCase))
                .Select(h => new SearchResult { Title = h.Title, Path = h.URL })
                .ToList();
        }
    }
}
