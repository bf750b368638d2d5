/*
 * Loads a document set definition from an XML file. It checks that the file exists, reads it as
 * text, deserializes it into XmlDocumentSet with XmlSerializer and wraps the result in a
 * DocumentSet, which keeps only the column values. Any failure during deserialization is rethrown
 * as UtilitiesException, whose message lists the messages of the exception chain followed by the
 * file path.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Xml.Serialization;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Utilities.Domain;
using RallaVik.Solutions.Provisioning.Utilities.Domain.Xml;

namespace RallaVik.Solutions.Provisioning.Utilities.Helpers
{
    public static class XmlFileHelper
    {
        public static IDocumentSet ReadDocumentSetXmlFile(string xmlFile)
        {
            if (!File.Exists(xmlFile))
            {
                throw new FileNotFoundException("File not found: " + xmlFile);
            }

            var xmlString = File.ReadAllText(xmlFile);

            XmlDocumentSet documentSetXml = null;
            try
            {
                // The text from File.ReadAllText is encoded as UTF-8 and read back by a
                // StreamReader, which defaults to UTF-8, so the characters reach the serializer
                // unchanged.
                using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(xmlString)))
                using (TextReader textReader = new StreamReader(stream))
                {
                    var serializer = new XmlSerializer(typeof(XmlDocumentSet));
                    documentSetXml = (XmlDocumentSet) serializer.Deserialize(textReader);
                }
            }
            catch (Exception ex)
            {
                var message = GetDeserialisationErrorMessage(ex, xmlFile);
                // The original exception is kept as the inner exception. Reflection supplies the
                // method name, so the message starts "XmlFileHelper.ReadDocumentSetXmlFile error.
                // ".
                throw new UtilitiesException("XmlFileHelper." + MethodBase.GetCurrentMethod().Name + " error. " + message, ex);
            }

            // A deserialized document without column values makes the DocumentSet constructor fail
            // outside the try block, so that failure is not wrapped.
            return new DocumentSet(documentSetXml);
        }

        static string GetDeserialisationErrorMessage(Exception ex, string filePath)
        {
            var sb = new StringBuilder();

            AddErrorMessageRecursively(ex, sb);

            // Only the error lines are returned when no path is given.
            if (!string.IsNullOrWhiteSpace(filePath))
            {
                sb.AppendLine($"In the file located at '{filePath}'.");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Walks down the InnerException chain, one line per message, and stops at the first inner
        /// exception whose message is null or blank, even when deeper exceptions exist.
        /// </summary>
        static void AddErrorMessageRecursively(Exception ex, StringBuilder sb)
        {
            sb.AppendLine(ex.Message);

            if (ex.InnerException != null && !string.IsNullOrWhiteSpace(ex.InnerException.Message))
            {
                AddErrorMessageRecursively(ex.InnerException, sb);
            }
        }

    }
}
