/*
 * Site collection creation settings bound to XML by XmlSerializer; CreateNewSiteCollection copies
 * the flags, the leaf prefix and the validation list from here, and reads numbering column names
 * from the List element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using RallaVik.DMF.CommandExtensions.Configurations;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
{
    [System.Serializable]
    [XmlType(TypeName = "SiteCollectionConfiguration")]
    public class SiteCollectionConfiguration
    {
        [XmlElement(ElementName = "NameLabel")]
        public string NameLabel { get; set; }

        [XmlElement(ElementName = "NumberLabel")]
        public NumberLabel NumberLabel { get; set; }

        [XmlElement(ElementName = "List")]
        public SiteCollectionList SiteCollectionList { get; set; }

        [XmlElement(ElementName = "CreateSitePropertiesList")]
        public bool CreateSitePropertiesList { get; set; }

        [XmlElement(ElementName = "ValidationDisabled")]
        public bool ValidationDisabled { get; set; }

        /// <summary>
        /// Starts empty when the element is absent; the consumer also turns null into empty.
        /// </summary>
        [XmlElement(ElementName = "SiteCollectionLeafUrlPrefix")]
        public string SiteCollectionLeafUrlPrefix { get; set; } = string.Empty;

        /// <summary>
        /// Filled from Validation elements inside a Validations wrapper; because it starts as an
        /// empty list, a missing wrapper leaves it empty rather than null.
        /// </summary>
        [XmlArray(ElementName = "Validations")]
        [XmlArrayItem(ElementName = "Validation")]
        public List<ValidationModel> ValidationModels { get; set; } = new List<ValidationModel>();
    }
}
