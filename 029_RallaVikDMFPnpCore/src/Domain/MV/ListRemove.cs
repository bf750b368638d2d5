/*
 * Maps the names of content types and the titles of views to remove from a list. Each exposes its
 * value upper-cased as a case-insensitive key, which throws when that value is null.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
    [Serializable]
    [XmlType("ContentType")]
    public class SiteListDeleteContentType
    {
       
        [XmlAttribute("Name")]
        public string Name { get; set; }
        public string NameHashCode
        {
            get { return this.Name.ToUpper(); }
        }

    }

    [Serializable]
    [XmlType("View")]
    public class SiteListDeleteViews
    {

        [XmlAttribute("Title")]
        public string Title { get; set; }
        public string TitleHashCode
        {
            get { return this.Title.ToUpper(); }
        }

    }
}
