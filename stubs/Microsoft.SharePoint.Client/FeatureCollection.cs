// Stand-in for Microsoft.SharePoint.Client.FeatureCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class FeatureCollection : ClientObjectCollection<Feature>
    {
        public FeatureCollection(ClientRuntimeContext context) : base(context)
        {
        }

        /// <summary>Returns the active feature, or an object whose ServerObjectIsNull is true once loaded.</summary>
        public Feature GetById(Guid featureId)
        {
            return Items.FirstOrDefault(f => f.DefinitionId == featureId) ?? new Feature(Context) { Missing = true, DefinitionId = featureId };
        }

        public Feature Add(Guid featureId, bool force, FeatureDefinitionScope featdefScope)
        {
            return Items.FirstOrDefault(f => f.DefinitionId == featureId) ?? AddItem(new Feature(Context) { DefinitionId = featureId });
        }

        public void Remove(Guid featureId, bool force)
        {
            Items.RemoveAll(f => f.DefinitionId == featureId);
        }
    }
}
