/*
 * Maps a view's Aggregations element; only its Value attribute is kept.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    [Serializable]
    [XmlType(TypeName = "Aggregations", Namespace = "")]
    public class SiteList_View_Inner_Aggregations
    {
        [XmlAttribute(AttributeName = "Value")]
        public string Value { get; set; }
    }
}
