// Stand-in for Microsoft.SharePoint.Client.ViewCreationInformation (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ViewCreationInformation
    {
        public string Title { get; set; }

        public string Query { get; set; }

        public uint RowLimit { get; set; }

        public bool Paged { get; set; }

        public bool PersonalView { get; set; }

        public bool SetAsDefaultView { get; set; }

        public string[] ViewFields { get; set; }

        public ViewType ViewTypeKind { get; set; }

        public int baseViewId { get; set; }

        public string ViewData { get; set; }

        public string ViewType2 { get; set; }

        public string AssociatedContentTypeId { get; set; }
    }
}
