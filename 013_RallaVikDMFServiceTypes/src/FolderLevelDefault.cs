/*
 * Maps an XML document onto classes. The document has a MetadataDefaults root holding "a"
 * elements. Each "a" element carries an href attribute and DefaultValue children. Each
 * DefaultValue has a FieldName attribute, and its element text is the value.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [XmlRoot("MetadataDefaults")]
    [Serializable]
    public class FolderLevelDefaults
    {
        [XmlElement("a")]
        public List<ScopedDefaultValues> ScopedFolderLevelDefaults { get; set; }
    }

    [Serializable]
    public class ScopedDefaultValues
    {
        [XmlElement("DefaultValue")]
        public List<DefaultValue> DefaultValues { get; set; }

        /// <summary>
        /// Holds the href text exactly as written in the XML; no decoding is done here.
        /// </summary>
        [XmlAttribute("href")]
        public string EncodedServerRelativeUrl { get; set; }
    }

    [Serializable]
    public class DefaultValue
    {
        [XmlText]
        public string Value { get; set; }
        [XmlAttribute("FieldName")]
        public string FieldInternalName { get; set; }
    }
}
