// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TermSet (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TermSet : ClientObject
    {
        public TermSet(ClientRuntimeContext context) : base(context)
        {
            Terms = new TermCollection(context);
        }

        public Guid Id { get; internal set; }

        public string Name { get; internal set; }

        public bool IsOpenForTermCreation { get; set; }

        public TermCollection Terms { get; }

        public Term CreateTerm(string name, int lcid, Guid newTermId)
        {
            return Terms.AddItem(new Term(Context) { Id = newTermId, Name = name });
        }

        /// <summary>Finds the terms whose label matches, as the label search of the term store does.</summary>
        public TermCollection GetTerms(LabelMatchInformation labelMatchInformation)
        {
            TermCollection found = new TermCollection(Context);
            string label = labelMatchInformation.TermLabel ?? string.Empty;
            found.Items.AddRange(Terms.Where(t => labelMatchInformation.StringMatchOption == StringMatchOption.ExactMatch
                    ? t.Name.Equals(label, StringComparison.OrdinalIgnoreCase)
                    : t.Name.StartsWith(label, StringComparison.OrdinalIgnoreCase))
                .Take(labelMatchInformation.ResultCollectionSize > 0 ? labelMatchInformation.ResultCollectionSize : int.MaxValue));
            return found;
        }
    }
}
