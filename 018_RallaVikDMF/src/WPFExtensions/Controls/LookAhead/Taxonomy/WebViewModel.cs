using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.Taxonomy
{
    /// <summary>
    /// Searches the terms of one term set (under its anchor term, when given) of a web's term store;
    /// with neither term store nor term set, the term sets of all term stores (keyword ones as
    /// isKeyword says).
    /// </summary>
    public class WebViewModel : TaxFieldViewModel
    {
        private readonly string _webUrl;
        private readonly Guid _anchorId;
        private readonly Guid _termStoreId;
        private readonly Guid _termSetId;
        private readonly bool _isKeyword;

        public WebViewModel(string webUrl, Guid anchorId, Guid termStoreId, Guid termSetId, bool isKeyword)
            : base(true)
        {
            _webUrl = webUrl;
            _anchorId = anchorId;
            _termStoreId = termStoreId;
            _termSetId = termSetId;
            _isKeyword = isKeyword;
        }

        protected override Task<IEnumerable<FieldTaxonomyValue>> FindAsync(string text) => Task.Run(() =>
        {
            var allTermSets = _termStoreId == Guid.Empty && _termSetId == Guid.Empty;
            var matchInfo = new TaxonomySuggestionsMatchInfo(_isKeyword)
            {
                start = text,
                sspList = _termStoreId,
                termSetList = _termSetId,
                anchorId = _anchorId,
                isSpanTermStores = allTermSets,
                isSpanTermSets = allTermSets || _isKeyword,
                isIncludePathData = true
            };
            TaxonomySuggestionsResult result = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service =>
            {
                result = service.GetTaxonomySuggestionsResult(_webUrl, matchInfo.ToString());
            });
            // Suggestions without a term id (a new keyword) are not terms yet.
            return (result?.Groups ?? new List<TaxonomySuggestionGroup>()).SelectMany(group => group.Suggestions)
                .Where(suggestion => Guid.TryParse(suggestion.Id, out _))
                .Select(suggestion => new FieldTaxonomyValue(new Guid(suggestion.Id), suggestion.DefaultLabel, suggestion.Paths?.FirstOrDefault()));
        });
    }
}
