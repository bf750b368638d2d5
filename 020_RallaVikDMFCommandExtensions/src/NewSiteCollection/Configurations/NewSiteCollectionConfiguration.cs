/*
 * Root of an XML configuration document, read and written by XmlSerializer under the element names
 * in its attributes; it holds a menu label, an optional test-validation flag and the nested site
 * collection settings.
 */
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
{
    [XmlRoot(ElementName = "NewSiteCollectionConfiguration")]
    [System.Serializable]
    public class NewSiteCollectionConfiguration
    {
        [XmlElement(ElementName = "MenuLabel")]
        public string MenuLabel { get; set; }

        /// <summary>
        /// Nullable, so a missing TestValidation element stays null and can be told apart from an
        /// explicit false.
        /// </summary>
        [XmlElement(ElementName = "TestValidation")]
        public bool? TestValidation { get; set; }

        [XmlElement(ElementName = "SiteCollectionConfiguration")]
        public SiteCollectionConfiguration SiteCollectionConfiguration { get; set; }
    }
}
