/*
 * Maps a list column name and its backend property name, with the upper-cased name as a
 * case-insensitive key.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("Column")]
    public class SiteListColumn
    {
        [XmlAttribute("Name")]
        public string Name { get; set; }
        public string Name_HashCode
        {
            get { return this.Name.ToUpper(); }
        }

        /// <summary>
        /// this is the property name of the backend value
        /// </summary>
        [XmlAttribute("PropertyName")]
        public string PropertyName { get; set; }


        /// <summary>
        /// Never read from or written to XML, so it keeps whatever value code assigns after
        /// loading.
        /// </summary>
        [XmlIgnore]
        public string DefaultValue { get; set; }

    }
}
