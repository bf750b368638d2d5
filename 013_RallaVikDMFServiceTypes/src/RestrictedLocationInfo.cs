/*
 * Describes one location by its site, web, list and folder addresses, and classifies it as a web,
 * a list or a folder. Every address setter trims trailing slashes and turns null into an empty
 * string; the site and web setters also recompute IsNavigable. The classification properties are
 * worked out on each read from the stored addresses, so they always match the latest values.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    public class RestrictedLocationInfo
    {
        private string _siteUrl;
        private string _webUrl;
        private string _folderUrl;
        private string _listUrl;

        public string SiteUrl
        {
            get => _siteUrl ?? string.Empty;
            set
            {
                // For example, "/sites/a/" is stored as "/sites/a", so later comparisons ignore a
                // trailing slash.
                _siteUrl = value?.TrimEnd('/') ?? string.Empty;
                SetIsNavigable();
            }
        }

        public Guid HubSiteId { get; set; }

        public string WebUrl
        {
            get => _webUrl ?? string.Empty;
            set
            {
                _webUrl = value?.TrimEnd('/') ?? string.Empty;
                SetIsNavigable();
            }
        }

        public string FolderUrl
        {
            get => _folderUrl ?? string.Empty;
            set => _folderUrl = value?.TrimEnd('/') ?? string.Empty;
        }

        public string ListUrl
        {
            get => _listUrl ?? string.Empty;
            set => _listUrl = value?.TrimEnd('/') ?? string.Empty;
        }

        /// <summary>
        /// Picks the most specific address that is set: the folder first, then the list, then the
        /// web.
        /// </summary>
        public string LocationUrl
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(FolderUrl))
                    return FolderUrl;
                if (!string.IsNullOrWhiteSpace(ListUrl))
                    return ListUrl;
                return WebUrl ?? string.Empty;
            }
        }

        /// <summary>
        /// Only the SiteUrl and WebUrl setters update this. It starts false and becomes true once
        /// both hold non-blank text; the list and folder setters leave it unchanged.
        /// </summary>
        public bool IsNavigable { get; private set; }

        private void SetIsNavigable()
        {
            IsNavigable = !string.IsNullOrWhiteSpace(SiteUrl) && !string.IsNullOrWhiteSpace(WebUrl);
        }

        public bool IsFolder => IsNavigable
                               && !string.IsNullOrWhiteSpace(ListUrl)
                               && !string.IsNullOrWhiteSpace(FolderUrl)
                               && !ListUrl.Equals(FolderUrl, StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// A folder equal to the list, ignoring case, counts as the list itself. For example,
        /// ListUrl /sites/a/Docs with FolderUrl /sites/a/docs/ trims to a match, so IsList is true
        /// and IsFolder is false.
        /// </summary>
        public bool IsList => IsNavigable
                              && !string.IsNullOrWhiteSpace(ListUrl)
                              && (string.IsNullOrWhiteSpace(FolderUrl)
                                  || FolderUrl.Equals(ListUrl, StringComparison.OrdinalIgnoreCase));

        public bool IsWeb => IsNavigable
                             && string.IsNullOrWhiteSpace(ListUrl)
                             && string.IsNullOrWhiteSpace(FolderUrl);
    }
}
