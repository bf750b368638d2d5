/*
 * Maps one column name and value pair, with the upper-cased name as a case-insensitive key that
 * throws if Name is null.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("Column")]
    public class SiteListItemColumn 
    {

        public string NameHashCode
        {
            get { return this.Name.ToUpper(); }
        }
        [XmlAttribute("Name")]
        public string Name { get; set; }

        [XmlAttribute("Value")]
        public string Value { get; set; }

    }
}
