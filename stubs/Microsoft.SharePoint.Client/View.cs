// Stand-in for Microsoft.SharePoint.Client.View (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class View : ClientObject
    {
        public View(ClientRuntimeContext context) : base(context)
        {
            ViewFields = new ViewFieldCollection(context);
        }

        internal List ParentList { get; set; }

        public Guid Id { get; internal set; }

        public string Title { get; set; }

        public bool Hidden { get; set; }

        public bool DefaultView { get; set; }

        public bool MobileView { get; set; }

        public bool MobileDefaultView { get; set; }

        public bool DefaultViewForContentType { get; set; }

        public ContentTypeId ContentTypeId { get; set; }

        public string ViewQuery { get; set; }

        public uint RowLimit { get; set; }

        public bool Paged { get; set; }

        public string JSLink { get; set; }

        public string Aggregations { get; set; }

        public string AggregationsStatus { get; set; }

        public ViewScope Scope { get; set; }

        public bool PersonalView { get; internal set; }

        public string ViewType { get; internal set; } = "HTML";

        public string BaseViewId { get; internal set; } = "1";

        public string ViewData { get; set; }

        public string ViewType2 { get; set; }

        public string AssociatedContentTypeId { get; set; }

        public ViewFieldCollection ViewFields { get; }

        public void Update()
        {
        }

        public void DeleteObject()
        {
            RemoveFromParent();
        }
    }
}
