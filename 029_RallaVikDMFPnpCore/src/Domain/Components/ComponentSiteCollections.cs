/*
 * XML-serializable component holding the site collections read from repeated SiteCollection
 * elements, under the shared Component type name.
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
    public class ComponentSiteCollections : CommonBase
    {
        [XmlElement(ElementName = "SiteCollection")]
        public List<SiteCollection> SiteCollections { get; set; }
    }
}
