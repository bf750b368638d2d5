/*
 * Holds a site URI and locale ID; XML serialization writes the URI as a Location string and
 * ignores the Uri property.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.SharePoint.Types
{
    public class miveRenSite
    {
        public miveRenSite Clone()
        {
            return new miveRenSite(Uri)
            {
                Uri = new Uri(Uri.OriginalString),
                LocaleID = LocaleID,
            };
        }

        public miveRenSite() {}

        public miveRenSite(Uri uri)
        {
            Uri = uri;
        }

        public int LocaleID { get; set; }

        [XmlElement("Location")]
        public string UriString
        {
            // Throws when Uri is null; the setter throws on text that is not an absolute URI.
            get { return Uri.ToString(); }
            set { Uri = new Uri(value); }
        }

        [XmlIgnore]
        public Uri Uri { get; set; }
    }
}
