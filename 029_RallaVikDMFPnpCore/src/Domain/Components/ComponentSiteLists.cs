using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.PnP;
using System;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    /// <summary>
    /// List instances kept as raw PnP XML, together with switches for how they are applied.
    /// </summary>
    [Serializable]
    [XmlType(TypeName = "Component", Namespace = "")]
    public class ComponentSiteLists : ComponentPnpBase<SiteList>
    {
        /// <summary>
        /// Indicates we want to remove the default components like AddUser and EditForm         
        /// </summary>
        [XmlAttribute(AttributeName = "RemoveDefaultComponents")]
        public bool RemoveDefaultComponents { get; set; }
        /// <summary>
        /// Indicates that existing Document content type should be overwritten as opposed to just added to.
        /// </summary>
        [XmlAttribute(AttributeName = "DeleteExistingDocumentContentType")]
        public bool DeleteExistingDocumentContentType { get; set; }
        [XmlAttribute(AttributeName = "DeleteExistingViews")]
        public bool DeleteExistingViews { get; set; }

        [XmlAnyElement(Name = "ListInstance", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        public override XmlNode[] XmlNodes { get; set; }
        /// <summary>
        /// Only get list instances that are system/default lists
        /// </summary>
        /// <returns></returns>
        public bool IsDefault()
        {
            // Matches "DEFAULT" anywhere in Key, ignoring case, so a key such as "MyDefaultLists"
            // counts too.
            return this.Key.IndexOf("DEFAULT", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Relaxed unless the attribute sets another value.
        /// </summary>
        [XmlAttribute(AttributeName = "ProcessingType")]
        public ProcessingType ProcessingType { get; set; } = ProcessingType.Relaxed;

        /// <summary>
        /// CSOM unless the attribute sets another value.
        /// </summary>
        [XmlAttribute(AttributeName = "EngineType")]
        public EngineType EngineType { get; set; } = EngineType.CSOM;
    }
}
