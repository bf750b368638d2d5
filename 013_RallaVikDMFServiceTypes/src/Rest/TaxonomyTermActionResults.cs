/*
 * Result wrappers for taxonomy calls, each pairing its content with an Error string.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class TaxonomyTerms
    {
        private List<TaxonomyTerm> _content;
        public List<TaxonomyTerm> Content
        {
            // Never null: the getter creates an empty list on first read, and the setter swaps
            // null for an empty list.
            get => _content ?? (_content = new List<TaxonomyTerm>());
            set => _content = value ?? new List<TaxonomyTerm>();
        }

        public string Error { get; set; }
    }

    public class NewTaxonomyItemResult
    {
        public TaxonomyTerm Content { get; set; }

        public string Error { get; set; }
    }
}
