/*
 * XML-serializable component naming the site lists to find, read from repeated List elements into
 * a list that starts out empty.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentFindSiteList : CommonBase
    {
        [XmlElement(ElementName = "List")]
        public List<SiteList> SiteLists { get; set; } = new List<SiteList>();
    }
}
