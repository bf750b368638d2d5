/*
 * Suggestion response: a type marker string and the suggestion groups, both of which start empty.
 */
namespace RallaVik.DMF.ServiceTypes.Rest { 
    using System.Collections.Generic;

    public class  TaxonomySuggestionsResult {
        public string __type { get; set; } = string.Empty;
        public List<TaxonomySuggestionGroup> Groups { get; set; } = new List<TaxonomySuggestionGroup>();
    }
}
