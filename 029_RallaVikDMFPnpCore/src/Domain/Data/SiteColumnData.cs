/*
 * XML root for site column data: a Provisioning element in the PnP provisioning schema namespace
 * whose Component children are unqualified.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    [Serializable]
    [XmlRoot(ElementName = "Provisioning", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class SiteColumnData
    {
        [XmlElement(ElementName = "Component", Namespace = "")]
        public List<ComponentSiteColumns> Components { get; set; } = new List<ComponentSiteColumns>();
    }
}
