using System;
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Taxonomy;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using TaxonomyPickerControl = RallaVik.DMF.WPFExtensions.Controls.LookAhead.Taxonomy.TaxonomyPicker;

namespace RallaVik.DMF.Interop.Controls
{
    /// <summary>
    /// Wraps the WPF taxonomy picker control in a ProxyObject; callers only ever receive the inner
    /// control, never this wrapper.
    /// </summary>
    public class TaxonomyPicker : ProxyObject
    {
        #region Constructors

        /// <summary>
        /// The inner control is built by CreateInternal before the base constructor runs, so its
        /// DataContext is already set when ProxyObject receives it.
        /// </summary>
        private TaxonomyPicker(String webUrl,
                               Guid anchorId,
                               Guid termStoreId,
                               Guid termSetId,
                               bool isKeyword)
            : base(CreateInternal(webUrl, anchorId, termStoreId, termSetId, isKeyword))
        {
            // Constructor is implemented in class <see cref="ProxyObject" />.
        }

        /// <summary>
        /// Builds the picker with no DataContext, so it has no web, term store or term set until
        /// the caller supplies a view model.
        /// </summary>
        private TaxonomyPicker()
            : base(new TaxonomyPickerControl())
        {
            // Constructor is implemented in class <see cref="ProxyObject" />.
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Hides the base Object property so callers get the inner control typed as the WPF
        /// taxonomy picker instead of a plain object.
        /// </summary>
        protected new TaxonomyPickerControl Object
        {
            get
            {
                return base.Unwrap<TaxonomyPickerControl>();
            }
        }

        #endregion

        #region Public Static Methods

        /// <summary>
        /// Creates a custom DMF Field Control for searching and selecting
        /// values stored in a supported Taxonomy Field.
        /// </summary>
        public static UserControl Create()
        {
            // The wrapper is thrown away once the inner control is taken; only the returned
            // UserControl stays with the caller.
            var picker = new TaxonomyPicker();
            return picker.Object;
        }

        /// <summary>
        /// Creates a custom DMF Field Control for searching and selecting
        /// values stored in a supported Taxonomy Field.
        /// </summary>
        /// <param name="webUrl">The Site Url of the Web. ie: http://server/sites/mysite/</param>
        /// <param name="anchorId">The ID of the WebRoot Anchor Term Set. ie: Site Collection Anchor = 0AFCD635-6336-4411-B642-2059D10B4978</param>
        /// <param name="termStoreId">The ID of the parent Term Store that contains the Term Set.</param>
        /// <param name="termSetId">The ID of the Term Set.</param>
        /// <param name="isKeyword">Indicates whether the Term Set should be treated like a Keyword Term Set.</param>
        public static UserControl Create(
            String webUrl,
            Guid anchorId,
            Guid termStoreId,
            Guid termSetId,
            bool isKeyword)
        {
            var picker = new TaxonomyPicker(webUrl, anchorId, termStoreId, termSetId, isKeyword);
            return picker.Object;
        }

        /// <summary>
        /// Returns a formatted string representing the selected Taxonomy Terms.
        /// ie. Level1|Level2|T1;#Level1|Level2|T1 Child|T1 Child;#
        /// </summary>
        /// <param name="picker">The DMF Custom Field Control to read the value from.</param>
        public static String GetSelectedItems(UserControl picker)
        {
            // Any control not built by this class, or a null argument, yields an empty string
            // instead of an exception.
            if (!(picker is TaxonomyPickerControl taxonomyPicker))
            {
                return String.Empty;
            }

            // The selected terms are read from the item context view model found through
            // VisualHelper, not from the control itself; without that context the result is empty.
            if (!VisualHelper.TryGetItemContext(taxonomyPicker, out TaxFieldViewModel vm))
            {
                return String.Empty;
            }

            return FieldTaxonomyValue.ToFormattedStringValue(vm.SelectedTerms);
        }

        #endregion

        #region Private Static Helper Methods

        /// <summary>
        /// Creates a <see cref="TaxonomyPicker" /> based on the arguments provided.
        /// 
        /// If a valid Term Set is provided the <see cref="TaxonomyPicker" /> will be configured to only allow
        /// selection of Terms from that Term Set.
        /// 
        /// If both the <paramref name="termStoreId" /> AND <paramref name="termSetId" /> are Guid.Empty the
        /// <see cref="TaxonomyPicker" /> will be configured to allow selection from All Term Sets based on the 
        /// <paramref name="isKeyword" /> parameter.
        /// </summary>
        /// <param name="webUrl">The Url of the Web where the Tax Field is located.</param>
        /// <param name="anchorId">
        /// Identifies the root anchor Term of the Term Set Scope.
        /// The Tax Picker will honor the scoping Anchor Term when filtering the selection.
        /// If Empty no anchoring is performed which effectively returns all terms regardless of scope.</param>
        /// <param name="termStoreId">The identifier for the Term Store. Guid.Empty for All Term Stores.</param>
        /// <param name="termSetId">The identifier for the Term Set. Guid.Empty for All Term Sets.</param>
        /// <param name="isKeyword">Indicates if the Term Set is a Keyword Term Set.
        /// This flag is only used when both <paramref name="termStoreId" /> AND 
        /// <paramref name="termSetId" /> are Guid.Empty.
        /// When set to true, <see cref="TaxonomyPicker" /> will be created to allow selection from All  
        /// Keyword Term Sets. When set to false, <see cref="TaxonomyPicker" /> will be created to allow  
        /// selection from All Term Sets.
        /// </param>
        /// <returns></returns>
        static TaxonomyPickerControl CreateInternal(
            String webUrl,
            Guid anchorId,
            Guid termStoreId,
            Guid termSetId,
            bool isKeyword)
        {
            // The WebViewModel set as DataContext carries all scoping rules; the two Guid.Empty
            // case and isKeyword are applied there, not here.
            return new TaxonomyPickerControl
            {
                DataContext = new WebViewModel(webUrl, anchorId, termStoreId, termSetId, isKeyword)
            };
        }

        #endregion
    }
}
