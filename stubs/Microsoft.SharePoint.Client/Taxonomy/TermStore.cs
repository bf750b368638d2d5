// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TermStore (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TermStore : ClientObject
    {
        public TermStore(ClientRuntimeContext context) : base(context)
        {
            Groups = new TermGroupCollection(context);
        }

        public Guid Id { get; internal set; }

        public string Name { get; internal set; }

        public int DefaultLanguage { get; internal set; } = 1033;

        public TermGroupCollection Groups { get; }

        private TermSet _keywordsTermSet;

        /// <summary>The store holds terms in its default language only.</summary>
        public System.Collections.Generic.IEnumerable<int> Languages => new[] { DefaultLanguage };

        /// <summary>The term set of the enterprise keywords, made on first use.</summary>
        public TermSet KeywordsTermSet => _keywordsTermSet ?? (_keywordsTermSet = new TermSet(Context) { Id = Guid.NewGuid(), Name = "Keywords", IsOpenForTermCreation = true });

        public TermSet GetTermSet(Guid termSetId)
        {
            return Groups.SelectMany(g => g.TermSets).FirstOrDefault(ts => ts.Id == termSetId) ?? new TermSet(Context) { Missing = true, Id = termSetId };
        }

        /// <summary>The site collection's own term group; it is made when asked for and missing.</summary>
        /// <summary>The term with the id in any term set of the store; a term that stands for nothing when none has it.</summary>
        public Term GetTerm(Guid termId)
        {
            return Groups.SelectMany(g => g.TermSets).SelectMany(s => s.Terms).FirstOrDefault(t => t.Id == termId)
                ?? new Term(Context) { Id = termId, Missing = true };
        }

        public TermGroup GetSiteCollectionGroup(Site currentSite, bool createIfMissing)
        {
            string name = "Site Collection - " + new Uri(currentSite.Url).Host + new Uri(currentSite.Url).AbsolutePath.Replace('/', '-').TrimEnd('-');
            TermGroup group = Groups.FirstOrDefault(g => g.IsSiteCollectionGroup && g.Name == name);
            if (group == null && createIfMissing)
            {
                group = Groups.AddItem(new TermGroup(Context) { Id = Guid.NewGuid(), Name = name, IsSiteCollectionGroup = true });
            }
            return group ?? new TermGroup(Context) { Missing = true, Name = name };
        }

        public TermGroup CreateGroup(string name, Guid id)
        {
            return Groups.AddItem(new TermGroup(Context) { Id = id, Name = name });
        }

        public void CommitAll()
        {
        }
    }
}
