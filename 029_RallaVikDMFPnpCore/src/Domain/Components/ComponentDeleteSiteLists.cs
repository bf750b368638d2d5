/*
 * XML-serializable component listing the site lists to delete, read from repeated List elements,
 * with a short text description of itself for logging.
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
    public class ComponentDeleteSiteLists : CommonBase
    {
        /// <summary>
        /// Only the first list's title goes into the description; an empty list yields the
        /// missing-node text instead of indexing element zero.
        /// </summary>
        public string DeleteSiteListsToString()
        {
            return SiteLists.Count > 0 ?
                $"DeleteSiteListsComponent=[Title:'{SiteLists[0].Title}']" :
                "DeleteSiteListsComponent=[missing site list Xml node]";
        }

        [XmlElement(ElementName = "List")]
        public List<SiteList> SiteLists { get; set; } = new List<SiteList>();
    }
}
