// Stand-in for Microsoft.SharePoint.Client.Taxonomy.Term (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class Term : ClientObject
    {
        public Term(ClientRuntimeContext context) : base(context)
        {
        }

        public Guid Id { get; internal set; }

        public string Name { get; internal set; }

        /// <summary>The terms of the stand-in sit at the top of their term set: the path is the name.</summary>
        public string PathOfTerm => Name;

        /// <summary>The stand-in's terms have one label, their name, the default one.</summary>
        public LabelCollection Labels
        {
            get
            {
                var labels = new LabelCollection(Context);
                labels.AddItem(new Label(Context) { Value = Name, IsDefaultForLanguage = true });
                return labels;
            }
        }
    }

    public class Label : ClientObject
    {
        public Label(ClientRuntimeContext context) : base(context)
        {
        }

        public string Value { get; internal set; }

        public bool IsDefaultForLanguage { get; internal set; }
    }

    public class LabelCollection : ClientObjectCollection<Label>
    {
        public LabelCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
