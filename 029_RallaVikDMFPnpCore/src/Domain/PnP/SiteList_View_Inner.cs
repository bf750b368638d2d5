/*
 * XML-mapped inner part of a list view, built by wrapping a view's child elements. It exposes the
 * query, row limit, aggregations, JS link and view fields. It can also filter the view fields down
 * to those the target list actually has.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Helpers;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    [Serializable]
    [XmlType(TypeName = nameof(SiteList_View_Inner), Namespace = "")]
    public class SiteList_View_Inner
    {
        public const string SiteList_View_Inner_ElementName = "SiteList_View_Inner";

        [XmlAnyElement(Name = "Query")] public XmlNode Query { get; set; }

        public string Get_Query_Unstandarised_Xml()
        {
            // Returns only the markup inside the Query element; throws if the view had no Query.
            return Query.InnerXml.Unstandardise_Xml();
        }

        public String[] ViewFields_Filtered(FieldCollection list_Fields, PackageContext packageContext,
            string viewTitle)
        {
            // These LINQ queries are deferred, so each Count and the final ToArray rerun the
            // filter.
            IEnumerable<string> viewFields = ViewFields.Select(viewField => viewField.Name);

            int vewFields_Count = viewFields.Count();

            if (list_Fields != null)
            {
                var existingFields = list_Fields.Select(f => f.InternalName.ToUpper());
                // Keeps names that match any list field's internal name, ignoring case; when
                // list_Fields is null nothing is removed.
                viewFields = viewFields.Where(name => existingFields.Contains(name.ToUpper()));
            }

            // Example: 6 view fields, 2 of them missing from the list, returns 4 names and logs
            // that '2' fields were filtered out.
            if (vewFields_Count > viewFields.Count())
            {
                packageContext.Diagnostics_AppendLine_Indented($"{nameof(CsomHelper)}.{nameof(ViewFields_Filtered)}:ViewFields_Filtered:FilteredOutFields:Filtered out '{vewFields_Count - viewFields.Count()}' fields from '{viewTitle}' view.");
            }

            return viewFields.ToArray();
        }

        [XmlElement(ElementName = "RowLimit")]
        public SiteList_View_Inner_RowLimit RowLimit { get; set; }

        [XmlElement(ElementName = "Aggregations")]
        public SiteList_View_Inner_Aggregations Aggregations { get; set; }

        public bool Has_Aggregation()
        {
            return Aggregations != null && string.IsNullOrWhiteSpace(Aggregations.Value) == false;
        }

        [XmlElement(ElementName = "JSLink")] public string JSLink { get; set; }


        [XmlArray(ElementName = "ViewFields")]
        [XmlArrayItem(ElementName = "FieldRef", Namespace = "")]
        public List<SiteList_View_Inner_FieldRef> ViewFields { get; set; } = new List<SiteList_View_Inner_FieldRef>();
    }
}
