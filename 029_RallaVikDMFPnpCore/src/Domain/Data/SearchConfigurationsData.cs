using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    /// <summary>
    /// Unlike the other data files, this root element is named Search, not RallaVik.
    /// </summary>
    [Serializable()]
    [XmlRoot(ElementName = ("Search"))]
    public class SearchConfigurationsData
    {
        /// <summary>
        /// Component elements sit directly under the Search root.
        /// </summary>
        [XmlElement(ElementName = ("Component"))]
        public List<ComponentSearchConfigurations> Components { get; set; } = new List<ComponentSearchConfigurations>();
    }
}
