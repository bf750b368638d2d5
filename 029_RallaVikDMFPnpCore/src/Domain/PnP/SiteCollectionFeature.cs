/*
 * XML Feature element whose ID attribute is parsed to a Guid each time DefinitionId is read.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    [Serializable]
    [XmlType(TypeName = "Feature", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class SiteCollectionFeature {
        [XmlAttribute(AttributeName = "ID")]
        public string ID { get; set; }

        /// <summary>
        /// Guid.Parse throws on a null or malformed ID.
        /// </summary>
        public Guid DefinitionId { get { return Guid.Parse(ID); } }
    }
}
