// Stand-in for Microsoft.SharePoint.Client.Taxonomy.LabelMatchInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.Taxonomy
{
    public class LabelMatchInformation : ClientObject
    {
        public LabelMatchInformation(ClientRuntimeContext context) : base(context)
        {
        }

        public string TermLabel { get; set; }

        public bool DefaultLabelOnly { get; set; }

        public StringMatchOption StringMatchOption { get; set; }

        public int ResultCollectionSize { get; set; }

        public bool TrimUnavailable { get; set; }

        public int Lcid { get; set; }
    }
}
