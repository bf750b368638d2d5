using System;
using System.Collections.Generic;
using System.ComponentModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>Metadata-navigation term; selecting it filters the library by the term.</summary>
    public class TermVM : TreeItemVM
    {
        private bool _filterDescendents = true;

        public TermVM()
        {
        }

        public TermVM(miveRenTerm term, miveRenTermSet parentTermSet, TreeItemVM parent) : base(parent)
        {
            Term = term;
            ParentTermSet = parentTermSet ?? term?.ParentTermSet;
            Parent = parent;
            Name = term?.Name ?? string.Empty;
            ID = term?.ID ?? Guid.Empty;
            Path = parent?.Path;
            if (term != null && term.Children > 0)
            {
                Children.Add(new DummyVM());
            }
        }

        public miveRenTerm Term { get; set; }

        public miveRenTermSet ParentTermSet { get; set; }

        /// <summary>The term's label with its path ("Term [A:B]"), as the term filters of the local service read it.</summary>
        public string TermAndPath => Term?.TermAndPath;

        /// <summary>Whether the filter includes items tagged with terms below this one.</summary>
        public bool FilterDescendents
        {
            get => _filterDescendents;
            set
            {
                _filterDescendents = value;
                OnPropertyChanged(nameof(FilterDescendents));
            }
        }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationTaxonomyTerm;
        public override bool SupportsNavigation => true;
        public override bool HasChildren => Term == null || Term.Children > 0;

        public override ItemFilter CreateFilter() => new SPListFilter(this)
        {
            PageSize = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value
        };

        protected override void Load(bool skipFilter) => AddChildren(GetTerms(Term, ParentTermSet));

        protected override void LoadWithBackgroundWorker(bool skipFilter) => ExecuteBackgroundWorker(this);

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e) =>
            e.Result = e.Argument is TermVM termVm ? GetTerms(termVm.Term, termVm.ParentTermSet) : null;

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e) => AddChildren(e.Result as List<miveRenTerm>);

        private static List<miveRenTerm> GetTerms(miveRenTerm parentTerm, miveRenTermSet termSet)
        {
            List<miveRenTerm> terms = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { terms = proxy.GetNavigationTerms(parentTerm, termSet); });
            return terms;
        }

        private void AddChildren(List<miveRenTerm> terms)
        {
            foreach (var term in terms ?? new List<miveRenTerm>())
            {
                Children.Add(new TermVM(term, ParentTermSet, this));
            }
        }
    }
}
