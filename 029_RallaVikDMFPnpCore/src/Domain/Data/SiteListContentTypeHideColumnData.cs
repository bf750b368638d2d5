/*
 * Maps a RallaVik root of repeated Component elements onto a list of hide-column components.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    /// <summary>
    /// XmlSerializer root is RallaVik; every Component child fills Components.
    /// </summary>
    [Serializable()]
    [XmlRoot(ElementName = ("RallaVik"))]
    public class SiteListContentTypeHideColumnData
    {
        /// <summary>
        /// Component elements sit directly under the root; with none present the list stays empty,
        /// not null.
        /// </summary>
        [XmlElement(ElementName = ("Component"))]
        public List<ComponentSiteListsContentTypesHideColumns> Components { get; set; } = new List<ComponentSiteListsContentTypesHideColumns>();
    }
}
