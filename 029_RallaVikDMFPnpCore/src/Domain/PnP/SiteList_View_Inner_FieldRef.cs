/*
 * One FieldRef inside a view's ViewFields, reduced to its Name attribute.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    [Serializable]
    public class SiteList_View_Inner_FieldRef
    {
        [XmlAttribute(AttributeName = "Name")] public string Name { get; set; }
    }
}
