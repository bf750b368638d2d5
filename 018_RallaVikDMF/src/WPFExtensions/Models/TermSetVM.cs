using System;
using System.Collections.Generic;
using System.ComponentModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>Metadata-navigation term set of a library; its children are the top terms.</summary>
    public class TermSetVM : TreeItemVM
    {
        public TermSetVM()
        {
        }

        public TermSetVM(miveRenTermSet termSet, TreeItemVM parent) : base(parent)
        {
            TermSet = termSet;
            Parent = parent;
            Name = termSet?.FieldName ?? termSet?.Name ?? string.Empty;
            ID = termSet?.ID ?? Guid.Empty;
            Path = parent?.Path;
            Children.Add(new DummyVM());
        }

        public miveRenTermSet TermSet { get; set; }

        public override TreeItemTypes BaseItemType => TreeItemTypes.MetadataNavigationTaxonomyTermSet;

        protected override void Load(bool skipFilter) => AddChildren(GetTerms(TermSet));

        protected override void LoadWithBackgroundWorker(bool skipFilter) => ExecuteBackgroundWorker(TermSet);

        protected override void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e) => e.Result = GetTerms(e.Argument as miveRenTermSet);

        protected override void LoadAsync_WorkCompletedOk(RunWorkerCompletedEventArgs e) => AddChildren(e.Result as List<miveRenTerm>);

        private static List<miveRenTerm> GetTerms(miveRenTermSet termSet)
        {
            List<miveRenTerm> terms = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { terms = proxy.GetNavigationTermsFromTS(termSet); });
            return terms;
        }

        private void AddChildren(List<miveRenTerm> terms)
        {
            foreach (var term in terms ?? new List<miveRenTerm>())
            {
                Children.Add(new TermVM(term, TermSet, this));
            }
        }
    }
}
