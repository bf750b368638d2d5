/*
 * Maps a calculated column as a name plus a formula, keyed case-insensitively by the upper-cased
 * name, which throws if Name is null.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("Column")]
    public class SiteListCalculatedColumn
    {
        [XmlAttribute("Name")]
        public string Name { get; set; }
        public string Name_HashCode
        {
            get { return this.Name.ToUpper(); }
        }

        [XmlAttribute("Formula")]
        public string Formula { get; set; }

    }
}
