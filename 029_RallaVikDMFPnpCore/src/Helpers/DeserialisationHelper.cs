/*
 * Turns provisioning XML from files, XML nodes or strings into typed objects with XmlSerializer,
 * and builds document-set and folder objects from XElement nodes by hand. File loading first
 * checks that the file exists. It can then pass the raw text to signature verification, and it
 * hands the text to DeserialiseString, where every typed path ends. Failures in DeserialiseString
 * become a ProvisioningException whose message lists the chain of inner exception messages and,
 * when known, the file path; DeserialiseFile wraps that again in an ApplicationException. The
 * XElement readers check required attributes and throw XmlException, which the column reader turns
 * into a ProvisioningException.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Linq;
using System.Linq;
using System.Reflection;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class DeserialisationHelper
    {
        #region Public Methods

        /// <summary>
        /// Built-in and custom files differ only when the file is missing: a missing built-in file
        /// is an error, while a missing custom file yields new T(), an empty instance rather than
        /// null.
        /// </summary>
        public static T DeserialiseFile<T>(string filePath, bool builtIn,
            bool verifySignature, BaseContext context)
            where T : new()
        {
            try
            {
                var fileExists = File.Exists(filePath);
                if (!fileExists)
                {
                    // This FileNotFoundException is caught below and comes back out as an
                    // ApplicationException carrying its message.
                    if (builtIn)
                        throw new FileNotFoundException("BuiltIn file not found: '" + filePath + "'.");

                    // we are looking for custom, so ok if it does not exist
                    context?.DiagnosticsAppendLineIndented("Custom file does not exist " + filePath);
                    return new T();
                }
                else
                {
                    // read the file
                    var xml = File.ReadAllText(filePath);
                    // Verification is given the raw text as read from disk, and it runs before any
                    // deserialising.
                    if (verifySignature)
                    {
                        // verify the signature of the file
                        XmlSecurityHelper.VerifySignature(xml, filePath);
                    }

                    context?.DiagnosticsAppendLineIndented("File found " + filePath);
                    // File content is deserialised with the type's own root mapping (includeRoot
                    // false), with no namespace override and no case standardising; filePath is
                    // passed so that parse errors name the file.
                    return DeserialiseString<T>(xml, false, false, filePath, false);
                }
            }
            catch(Exception ex)
            {
                // Only the caught exception's message is carried over, not the exception object,
                // so the inner stack trace is dropped; the file path appears here as well as in
                // any message built by DeserialiseString.
                throw new ApplicationException(
                    "DeserialisationHelper.DeserialiseFile(filePath='" + filePath + "') failed. " +
                    ex.Message);
            }
        }

        /// <summary>
        /// The node's OuterXml is used, so the node's own element becomes the document root and a
        /// root override is applied; filePath is null, so error messages carry no file line.
        /// </summary>
        public static T DeserialiseXmlNode<T>(XmlNode node, bool includeNamespace, bool standardiseXml)
        {
            return DeserialiseString<T>(
                node.OuterXml, true,
                includeNamespace, null, standardiseXml);
        }


        public static T DeserialiseString<T>(string xml, bool includeRoot, bool includePnpNamespace,
            string filePath, bool standardiseXml)
        {
            // When standardiseXml is set, ="true", ="false" and Type="Html" in any casing are
            // rewritten to exactly these spellings, e.g. Required="TRUE" becomes Required="true".
            // XmlSerializer reads bool values only as lower-case true/false (or 1/0).
            var xmlToDeserialise = !standardiseXml ?
                xml :
                xml.StandardiseXml("=\"true\"")
                .StandardiseXml("=\"false\"")
                .StandardiseXml("Type=\"Html\"");

            try
            {
                // The string is encoded as UTF-8 and read back through a StreamReader, which
                // defaults to UTF-8, so the text reaches the serializer unchanged.
                using (var memoryStream = new MemoryStream(Encoding.UTF8.GetBytes(xmlToDeserialise)))
                {
                    using (TextReader textReader = new StreamReader(memoryStream))
                    {
                        XmlSerializer serializer = null;

                        if (includeRoot)
                        {
                            // A fresh XmlRootAttribute overrides the root mapping of T; with
                            // includePnpNamespace it also sets the namespace that the root element
                            // must carry.
                            var root = new XmlRootAttribute();
                            if (includePnpNamespace)
                            {
                                // Must match the namespace defined in the template file
                                root.Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema";
                            }

                            serializer = new XmlSerializer(typeof(T), root);
                        }
                        else
                        {
                            serializer = new XmlSerializer(typeof(T));
                        }

                        // Deserialize reports malformed XML or a root mismatch as an
                        // InvalidOperationException, whose inner exception holds the detail; it
                        // lands in the catch below.
                        return (T)serializer.Deserialize(textReader);
                    }
                }
            }
            catch (Exception ex)
            {            
                // The whole message chain is gathered because the serializer's outer message is
                // generic and the actual cause sits in the inner exceptions.
                string baseErrorMessage = GetDeserialisationErrorMessage(ex, filePath);
                throw new ProvisioningException("DeserialisationHelper.DeserialiseString error. " + baseErrorMessage);
            }
        }

        private static string GetDeserialisationErrorMessage(Exception ex, string filePath)
        {
            // This will recursively build a string of exception nodes
            var builder = new StringBuilder();
            AddErrorMessageRecursively(ex, builder);

            // A null or blank filePath, as passed from DeserialiseXmlNode, leaves the location
            // line out.
            if (!string.IsNullOrWhiteSpace(filePath))
            {
                builder.AppendLine("In the file located at '" + filePath + "'");
            }

            return builder.ToString();
        }

        /// <summary>
        /// Appends one line per exception, from outer to inner; the walk stops at the first inner
        /// exception whose message is blank, so anything nested below it is not reported.
        /// </summary>
        private static void AddErrorMessageRecursively(Exception ex, StringBuilder sb)
        {
            sb.AppendLine(ex.Message);
            if (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message))
            {
                AddErrorMessageRecursively(ex.InnerException, sb);
            }
        }

        #endregion

        /// <summary>
        /// Name and ParentContentTypeID must be present and non-blank; Payload is optional and is
        /// passed as null when absent.
        /// </summary>
        public static SiteListContentDocumentSet DeserialiseDocumentSet(XElement documentSetElement)
        {
            var nameAttribute = documentSetElement.Attribute("Name");
            if (nameAttribute == null || string.IsNullOrWhiteSpace(nameAttribute.Value))
                throw new XmlException("DocumentSet is missing a name.");

            var parentContentTypeIDAttribute = documentSetElement.Attribute("ParentContentTypeID");
            if (parentContentTypeIDAttribute == null || string.IsNullOrWhiteSpace(parentContentTypeIDAttribute.Value))
                throw new XmlException("DocumentSet is missing a parent content type ID.");

            var payloadAttribute = documentSetElement.Attribute("Payload");
            var siteListItemColumns = new System.Collections.Generic.List<SiteListItemColumn>();
            var documentSetPropertiesElements = documentSetElement.Elements("Properties");
            // Columns are read only when there is exactly one Properties element; with none, or
            // with more than one, the document set gets an empty column list.
            if (documentSetPropertiesElements.Count() == 1)
            {
                var columnElements = documentSetPropertiesElements.Elements("Column");
                // A Properties element that has no Column children is an error, unlike having no
                // Properties element at all.
                if (!columnElements.Any())
                    throw new XmlException("DocumentSet with Name='" + nameAttribute.Value + "' has a Properties element with zero Column elements.");

                foreach (var columnElement in columnElements)
                {
                    siteListItemColumns.Add(DeserialiseSiteListItemColumn(columnElement));
                }
            }

            return new SiteListContentDocumentSet(nameAttribute.Value, parentContentTypeIDAttribute.Value, payloadAttribute?.Value, siteListItemColumns);
        }

        /// <summary>
        /// Only a non-blank Name is required; Payload may be absent, in which case it becomes null.
        /// </summary>
        public static SiteListContentFolder Deserialise_Folder(XElement folderElement)
        {
            var nameAttribute = folderElement.Attribute("Name");
            if (nameAttribute == null || string.IsNullOrWhiteSpace(nameAttribute.Value))
                throw new XmlException("Folder is missing a name.");

            var payloadAttribute = folderElement.Attribute("Payload");
            return new SiteListContentFolder(nameAttribute.Value, payloadAttribute?.Value);
        }

        private static SiteListItemColumn DeserialiseSiteListItemColumn(XElement columnElement)
        {
            try
            {
                var nameAttribute = columnElement.Attribute("Name");
                if (nameAttribute == null || string.IsNullOrWhiteSpace(nameAttribute.Value))
                    throw new XmlException("Column is missing a name.");

                var valueAttribute = columnElement.Attribute("Value");
                // Value must exist but may be empty, so Value="" gives an empty string, while Name
                // must be non-blank.
                if (valueAttribute == null)
                    throw new XmlException("Column is missing a value attribute.");

                return new SiteListItemColumn() { Name = nameAttribute.Value, Value = valueAttribute.Value };
            }
            catch (Exception ex)
            {
                // The rethrown message names this class and method and embeds the whole column
                // element as XML text, so the failing element can be found in the source.
                throw new ProvisioningException(
                    string.Format(
                        "{0}.{1}(columnElement='{2}'). {3}",
                        nameof(DeserialisationHelper), MethodBase.GetCurrentMethod().Name,
                        columnElement, ex.Message));
            }
        }
    }
}
