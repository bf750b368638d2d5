/*
 * A list view: id, title and URL; flags for default, personal, hidden, paged and tabular views;
 * the view fields and query; the row limit and scope; and a content type id.
 */
using System;

namespace RallaVik.DMF.ServiceTypes.Rest{
    
    public class View : RestObject {
        public int BaseViewId { get; set; }

        public ContentTypeId ContentTypeId { get; set; }

        public bool DefaultView { get; set; }

        public bool DefaultViewForContentType { get; set; }

        public bool PersonalView { get; set; }

        public Guid Id { get; set; }

        public bool Paged { get; set; }

        public string ServerRelativeUrl { get; set; }

        public string Title { get; set; }

        public ViewFields ViewFields { get; set; }

        public string ViewQuery { get; set; }

        public int RowLimit { get; set; }

        public ViewScope Scope { get; set; }

        public bool Hidden { get; set; }

        public bool TabularView { get; set; }
    }
}
