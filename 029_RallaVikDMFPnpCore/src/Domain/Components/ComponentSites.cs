/*
 * XML-serializable component holding sites read from repeated Site elements, and able to tell
 * whether its key marks it as the default.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentSites : CommonBase
    {
        [XmlElement(ElementName = "Site")]
        public List<Site> Sites { get; set; }

        /// <summary>
        /// A substring match ignoring case, so a key such as "sites-Default-2" counts as default.
        /// </summary>
        public bool IsDefault()
        {
            return Key.IndexOf("DEFAULT", StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
