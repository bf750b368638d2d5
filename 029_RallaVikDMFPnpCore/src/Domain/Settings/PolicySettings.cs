/*
 * XML settings listing named functions, each switched on or off by its Enabled attribute.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Settings
{
    [Serializable]
    [XmlRoot(ElementName = "Functions")]
    public class PolicySettings
    {
        [XmlElement(ElementName = "Function")]
        public List<PolicySetting> Settings { get; set; }

        /// <summary>
        /// False when the list is null or has no entries.
        /// </summary>
        public bool IsPopulated => Settings != null && Settings.Count > 0;
    }

    [Serializable]
    [XmlType(TypeName = "Option")]
    public class PolicySetting
    {
        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        [XmlAttribute(AttributeName = "Enabled")]
        public bool Enabled { get; set; }

        public bool IsDisabled => !Enabled;
    }
}
