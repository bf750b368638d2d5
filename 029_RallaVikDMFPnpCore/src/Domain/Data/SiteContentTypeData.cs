/*
 * XML root for site content type data: a Provisioning element in the PnP schema namespace whose
 * Component children are unqualified.
 */
using RallaVik.DMF.PnpCore.Domain.Components;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    [Serializable]
    [XmlRoot(ElementName = "Provisioning", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class SiteContentTypeData
    {
        [XmlElement(ElementName = "Component", Namespace = "")]
        public List<ComponentSiteContentTypes> Components { get; set; } = new List<ComponentSiteContentTypes>();
    }
}
