/*
 * Maps a list Item element to its repeated Column name-value pairs, held directly without a
 * wrapper element.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("Item")]
    public class SiteListItem
    {
        [XmlElement("Column")]
        public List<SiteListItemColumn> Columns { get; set; }

    }
}
