/*
 * Maps a Site XML element holding title, URL segment, language and base template, with checks for
 * which optional settings were given.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("Site")]
    public class Site
    {

        [XmlAttribute("Title")]
        public string Title { get; set; }

        [XmlAttribute("UrlSegment")]
        public string UrlSegment { get; set; }

        /// <summary>
        /// Counts a language as given only when it is above 1000: 1033 gives true, while 1000, 0 or
        /// a missing element give false.
        /// </summary>
        public bool HasLanguageId()
        {
            if (LanguageId != null)
            {
                return LanguageId > 1000;
            }
            return false;
        }

        [XmlElement("LanguageId")]
        public int? LanguageId { get; set; }

        [XmlAttribute("Description")]
        public string Description { get; set; }

        public bool HasBaseSiteTemplate()
        {
            return !String.IsNullOrWhiteSpace(BaseSiteTemplate);
        }
        [XmlAttribute("BaseSiteTemplate")]
        public string BaseSiteTemplate { get; set; }

    }
}
