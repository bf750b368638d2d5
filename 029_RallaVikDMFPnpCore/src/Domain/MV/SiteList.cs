/*
 * Maps a List XML element with a title, a URL segment and an optional list category.
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("List")]
    public class SiteList
    {

        [XmlAttribute("Title")]
        public string Title { get; set; }

        public bool HasUrlSegment()
        {
            return !String.IsNullOrWhiteSpace(GetUrlSegment());
        }
        [XmlAttribute("UrlSegment")]
        public string UrlSegment { get; set; }

        public bool HasSpListCategory()
        {
            return SpListCategory != null;
        }
        [XmlElement("SpListCategory")]
        public SpListCategory? SpListCategory { get; set; }

        /// <summary>
        /// Strips every slash, e.g. "/Shared/Docs/" gives "SharedDocs". A null segment stays null,
        /// so HasUrlSegment then returns false.
        /// </summary>
        public string GetUrlSegment()
        {

            return UrlSegment?.Replace("/", String.Empty);
        }
    }
}
