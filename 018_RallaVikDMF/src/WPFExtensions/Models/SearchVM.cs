/*
 * Saved-search node: it carries a SearchMask and turns it either into a SearchFilter for listing
 * results or, through the local service, into a REST search URI. Each instance gets a new Guid ID
 * on construction, which MaskId exposes, and Clone keeps that ID so the copy counts as the same
 * search. LastAccessed starts at creation time and raises a change notification on every set.
 */
using System;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Models
{
    using RallaVik.DMF.ServiceProxy;
    using RallaVik.DMF.ServiceTypes.ServiceContracts;

    [FileOpeningIsSupportedWhenTreeItemSelected]
    public class SearchVM : TreeItemVM
    {
        #region Ctor

        public SearchVM()
        {
            ID = Guid.NewGuid();
        }

        public SearchVM(SearchMask mask, string name) : this()
        {
            Mask = mask;
            Name = name;
        }

        #endregion

        #region Properties

        public SearchMask Mask { get; set; }

        /// <summary>How the local service tells recent searches apart: the search's own ID, and the list and folder
        /// it was scoped to (empty when it was not).</summary>
        public Guid MaskId => ID;
        public Guid ListId { get; set; }
        public Guid FolderId { get; set; }

        private DateTime _lastAccessed = DateTime.Now;

        public override DateTime LastAccessed
        {
            get => _lastAccessed;
            set
            {
                _lastAccessed = value;
                OnPropertyChanged(nameof(LastAccessed));
            }
        }

        public override string WebUrl => string.Empty;
        public override string WebAppUrl => string.Empty;

        public override bool SupportsNavigation => true;

        #endregion

        #region

        public override object Clone()
        {
            var clone = new SearchVM(Mask, Name)
            {
                ID = ID
            };
            this.ReflectionCopyProperties(clone);
            return clone;
        }

        public override ItemFilter CreateFilter()
        {
            // A null Mask and a blank ServerLocation both lead to a traced warning and the invalid
            // filter instead of an exception.
            var serverLocation = Mask?.ServerLocation;
            if (string.IsNullOrWhiteSpace(serverLocation))
            {
                DMFUtilities.Trace.WriteWarning("SearchMask ServerLocation is null or empty");
                return CreateInvalidItemFilter();
            }

            // The location must also resolve to a server in the current ServerCollection;
            // otherwise the invalid filter is returned as well.
            if (DMFUtilities.ServerCollection.Current[serverLocation] == null)
            {
                DMFUtilities.Trace.WriteWarning($"Could not find Server with Mask Location:{serverLocation}");
                return CreateInvalidItemFilter();
            }

            // The page size comes from the FileListReturnRows setting, and the server location is
            // the one validated above.
            return new SearchFilter(Mask, DMFUtilities.DMFSettings.Current.FileListReturnRows.Value, serverLocation);
        }

        /// <summary>
        /// Creates a Search Uri, based on this search, and returns it
        /// </summary>
        public string CreateSearchUri()
        {
            // Unlike CreateFilter, this dereferences Mask without a check, so Mask must be set
            // before calling.
            var filter = Mask.GetFilter(); 
            var uri = string.Empty;

            // The delegate writes uri; if the proxy returns null, the method returns an empty
            // string instead.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                uri = proxy.CreateRestSearchUri(filter, Mask.ServerLocation,
                    Mask.StartRow, filter.PageSize,
                    Mask.RefinerList.GetDelimitedNames(),
                    Mask.RefinerList.GetDelimitedTokens(true),
                    string.Empty);
            });

            return uri ?? string.Empty;
        }

        #endregion
    }
}
