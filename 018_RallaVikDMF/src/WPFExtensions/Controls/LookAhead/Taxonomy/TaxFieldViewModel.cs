using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base;
using RallaVik.SharePoint.Types;
using System.Collections.Generic;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.Taxonomy
{
    /// <summary>
    /// Look-ahead search for taxonomy terms: the picked terms are SelectedTerms. Derived classes say
    /// where to search.
    /// </summary>
    public abstract class TaxFieldViewModel : LookAheadViewModelBase<FieldTaxonomyValue>
    {
        protected TaxFieldViewModel(bool allowMultipleSelection)
            : base(allowMultipleSelection)
        {
        }

        public IList<FieldTaxonomyValue> SelectedTerms => Selected;

        public override string GetItemLabel(object item) => (item as FieldTaxonomyValue)?.DisplayName ?? string.Empty;

        public override string GetItemDescription(object item) => (item as FieldTaxonomyValue)?.Path ?? string.Empty;
    }
}
