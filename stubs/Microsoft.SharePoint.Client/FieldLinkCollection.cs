// Stand-in for Microsoft.SharePoint.Client.FieldLinkCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class FieldLinkCollection : ClientObjectCollection<FieldLink>
    {
        public FieldLinkCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public FieldLink GetById(Guid id)
        {
            FieldLink link = Items.FirstOrDefault(l => l.Id == id);
            if (link == null)
            {
                InMemoryFarm.Fail("Invalid field name. {" + id + "}");
                return new FieldLink(Context) { Missing = true, Id = id };
            }
            return link;
        }

        public FieldLink Add(FieldLinkCreationInformation parameters)
        {
            FieldLink existing = Items.FirstOrDefault(l => l.Id == parameters.Field.Id);
            return existing ?? AddItem(new FieldLink(Context) { Id = parameters.Field.Id, Name = parameters.Field.InternalName, DisplayName = parameters.Field.Title });
        }

        /// <summary>Puts the named links first, in the given order; the others keep their order behind them.</summary>
        public void Reorder(string[] internalNames)
        {
            var ordered = internalNames.Select(n => Items.FirstOrDefault(l => l.Name == n)).Where(l => l != null).ToList();
            ordered.AddRange(Items.Except(ordered).ToList());
            Items.Clear();
            Items.AddRange(ordered);
        }
    }
}
