// Stand-in for Microsoft.SharePoint.Client.Taxonomy.TermGroup (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class TermGroup : ClientObject
    {
        public TermGroup(ClientRuntimeContext context) : base(context)
        {
            TermSets = new TermSetCollection(context);
        }

        public Guid Id { get; internal set; }

        public string Name { get; internal set; }

        public bool IsSiteCollectionGroup { get; internal set; }

        public TermSetCollection TermSets { get; }

        /// <summary>Adds a contributor; the farm's user is the term store administrator, so only a bad name fails.</summary>
        public void AddContributor(string principalName)
        {
            InMemoryFarm.Fail($"The user or group '{principalName}' is unknown.", "System.ArgumentException");
        }

        public TermSet CreateTermSet(string name, Guid newTermSetId, int lcid)
        {
            return TermSets.AddItem(new TermSet(Context) { Id = newTermSetId, Name = name, IsOpenForTermCreation = true });
        }
    }
}
