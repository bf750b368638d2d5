/*
 * XML root for a catalogue of packages, read from repeated Package elements into a list that
 * starts out empty.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    [Serializable]
    [XmlRoot(ElementName = "Catalogue")]
    public class PackageData
    {
        [XmlElement(ElementName = "Package")]
        public List<Package> Packages { get; set; } = new List<Package>();
    }
}
