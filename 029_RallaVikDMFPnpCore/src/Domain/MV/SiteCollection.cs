/*
 * Memberless type that serializes as an empty SiteCollection XML element.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("SiteCollection")]
    public class SiteCollection
    {

    }
}
