/*
 * Defines the XML shape of a library configuration, covering its labels, numbering, target list,
 * validations, and library types with their folder structure types. A Serializer turns files, XML
 * nodes or strings into these objects. For node or string input, boolean and Type="Html" attribute
 * values can first be normalised to the casing XmlSerializer expects. Parse failures are logged
 * and yield default, which is null for these classes.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Configurations
{
    [XmlType("LibraryConfiguration")]
    [Serializable]
    public class LibraryConfiguration
    {
        [XmlElement(ElementName = "Name")]
        public string Name { get; set; }

        [XmlElement(ElementName = "TypeLabel")]
        public string TypeLabel { get; set; }

        [XmlElement(ElementName = "ContentLabel")]
        public string ContentLabel { get; set; }

        [XmlElement(ElementName = "NameLabel")]
        public string NameLabel { get; set; }

        [XmlElement(ElementName = "NumberLabel")]
        public NumberLabel NumberLabel { get; set; }

        [XmlElement(ElementName = "SiteCollectionUrl")]
        public string SiteCollectionUrl { get; set; }

        [XmlElement(ElementName = "LibraryList")]
        public LibraryList LibraryList { get; set; }

        /// <summary>
        /// XmlSerializer reads only lowercase true/false (or 1/0) for a bool, so TRUE here parses
        /// only after standardisation. An absent element leaves the value false.
        /// </summary>
        [XmlElement(ElementName = "ValidationDisabled")]
        public bool ValidationDisabled { get; set; }

        /// <summary>
        /// Read as &lt;Validations&gt;&lt;Validation&gt;…&lt;/Validation&gt;&lt;/Validations&gt;.
        /// The list starts empty, so an absent wrapper gives an empty list, not null.
        /// </summary>
        [XmlArray(ElementName = "Validations")]
        [XmlArrayItem(ElementName = "Validation")]
        public List<ValidationModel> ValidationModels { get; set; } = new List<ValidationModel>();

        [XmlArray(ElementName = "LibraryTypes")]
        [XmlArrayItem(ElementName = "LibraryType")]
        public List<LibraryType> LibraryTypes { get; set; } = new List<LibraryType>();

        [XmlElement(ElementName = "LibraryLeafUrlPrefix")]
        public string LibraryLeafUrlPrefix { get; set; } = string.Empty;
    }

    /// <summary>
    /// For example, &lt;NumberLabel visible="true"&gt;No.&lt;/NumberLabel&gt; gives Visible true
    /// and Text "No.".
    /// </summary>
    [XmlType("NumberLabel")]
    [Serializable]
    public class NumberLabel
    {
        [XmlAttribute("visible")]
        public bool Visible { get; set; }

        [XmlText]
        public string Text { get; set; }
    }

    [XmlType("LibraryList")]
    [Serializable]
    public class LibraryList
    {
        [XmlElement(ElementName = "Url")]
        public string URL { get; set; }

        [XmlElement(ElementName = "DisplayName")]
        public string DisplayName { get; set; }

        [XmlElement(ElementName = "ItemNoColumn")]
        public string ItemNoColumn { get; set; }

        [XmlElement(ElementName = "Prefix")]
        public string Prefix { get; set; }

        [XmlElement(ElementName = "Suffix")]
        public string Suffix { get; set; }

        [XmlElement(ElementName = "NumPosition")]
        public string NumPosition { get; set; }
    }

    [XmlType("LibraryType")]
    [Serializable]
    public class LibraryType
    {
        [XmlElement(ElementName = "Name")]
        public string Name { get; set; }

        [XmlElement(ElementName = "Label")]
        public string Label { get; set; }

        [XmlArray(ElementName = "FolderStructureTypes")]
        [XmlArrayItem(ElementName = "FolderStructureType")]
        public List<FolderStructureType> FolderStructureTypes { get; set; } = new List<FolderStructureType>();

        [XmlArray(ElementName = "Validations")]
        [XmlArrayItem(ElementName = "Validation")]
        public List<ValidationModel> ValidationModels { get; set; } = new List<ValidationModel>();

        [XmlElement(ElementName = "LibraryConfigurationType")]
        public LibraryConfigurationType LibraryConfigurationType { get; set; }

        [XmlElement(ElementName = "LibraryName")]
        public string LibraryName { get; set; }

        [XmlElement(ElementName = "LibraryNumber")]
        public string LibraryNumber { get; set; }

        public ExtendedProperties ExtendedProperties { get; set; }
    }

    [XmlType("FolderStructureType")]
    [Serializable]
    public class FolderStructureType
    {
        [XmlElement(ElementName = "Name")]
        public string Name { get; set; }

        [XmlElement(ElementName = "Label")]
        public string Label { get; set; }
    }

    internal static class StringXmlExtensions
    {
        /// <summary>
        /// Rewrites every case-insensitive match of the text to the exact given spelling; with
        /// ="true", an attribute written ="TRUE" or ="True" becomes ="true". The pattern is escaped
        /// so the quotes match literally.
        /// </summary>
        internal static string StandardiseXml(this string source, string standardisedText)
        {
            return System.Text.RegularExpressions.Regex.Replace(source, System.Text.RegularExpressions.Regex.Escape(standardisedText), standardisedText, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Uses plain case-sensitive replaces to turn the standardised spellings into upper-case
        /// ones, so ="true" becomes ="TRUE" and Type="Html" becomes Type="HTML".
        /// </summary>
        internal static string UnstandardiseXml(this string xml)
        {
            return xml.Replace("=\"false\"", "=\"FALSE\"").Replace("=\"true\"", "=\"TRUE\"").Replace("Type=\"Html\"", "Type=\"HTML\"");
        }
    }

    public static class Serializer
    {
        /// <summary>
        /// Deserialises the file text as is, with no root override and no standardisation.
        /// DeserialiseString already logs bad XML and returns default, so the catch here only sees
        /// read failures. Those then fall through, so with thowIfMissing set, an unreadable file
        /// also throws FileNotFoundException.
        /// </summary>
        public static T DeserialiseFile<T>(string filePath, bool thowIfMissing) where T : new()
        {
            if (System.IO.File.Exists(filePath))
            {
                try
                {
                    var xml = System.IO.File.ReadAllText(filePath);
                    return DeserialiseString<T>(xml, false, 
                        filePath, false);
                }
                catch (Exception e)
                {
                    Logging.LogError(e);
                }
            }
            if (thowIfMissing) throw new System.IO.FileNotFoundException($"File not found: '{filePath}'.");

            return default;
        }

        /// <summary>
        /// OuterXml includes the node's own element, and includeRoot is always passed as true.
        /// </summary>
        public static T DeserialiseXmlNode<T>(XmlNode node, bool standardiseXml, string xmlDescription)
        {
            return DeserialiseString<T>(node.OuterXml, true, xmlDescription, standardiseXml);
        }

        public static T DeserialiseString<T>(string xml, bool includeRoot, string xmlDescription, bool standardiseXml)
        {
            // Applies the three rewrites in order (true, false, then Type="Html"), each across the
            // whole string.
            var standardisedXml = standardiseXml
                ? xml.StandardiseXml("=\"true\"").StandardiseXml("=\"false\"").StandardiseXml("Type=\"Html\"")
                : xml;
            try
            {
                // The string is encoded to UTF-8 bytes and read back through a StreamReader; both
                // are disposed when the method returns.
                using var stream = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(standardisedXml));
                using System.IO.TextReader reader = new System.IO.StreamReader(stream);
                XmlSerializer serialiser;
                if (includeRoot)
                {
                    // When includeRoot is true, a root override with no element name set is used;
                    // otherwise the serializer takes its root from T's own attributes.
                    var root = new XmlRootAttribute();
                    serialiser = new XmlSerializer(typeof(T), root);
                }
                else
                {
                    serialiser = new XmlSerializer(typeof(T));
                }
                return (T)serialiser.Deserialize(reader);
            }
            catch (Exception x)
            {
                // The description names the source in the log, and the method then returns
                // default.
                Logging.LogError($"Deserialisation error in '{xmlDescription}'. {x}");
            }

            return default;
        }
    }
}
