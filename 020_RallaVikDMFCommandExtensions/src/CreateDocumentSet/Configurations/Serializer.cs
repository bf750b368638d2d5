/*
 * Reads configuration objects from XML files with XmlSerializer, choosing the file by the
 * requested type. LoadFromXml resolves the path, DeserializeXml opens the file, and
 * DeserializeStream parses it. Each step logs and returns default(T) instead of throwing, so
 * callers get null for reference types whenever the file is missing or unreadable.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Configurations
{
    internal static class Serializer
    {
        /// <summary>
        /// Type-to-file map; any type not listed here falls back to the default configuration file.
        /// </summary>
        private static readonly Dictionary<Type, string> s_xmlLocations = new Dictionary<Type, string>
        {
            {typeof(DocSetConfiguration), FilePaths.StoreDocSetConfigFile},
            {typeof(DefaultConfiguration), FilePaths.StoreDefaultConfigFile},
        };

        internal static T LoadFromXml<T>()
        {
            var key = typeof(T);
            // For example, LoadFromXml<DocSetConfiguration>() reads StoreDocSetConfigFile, while
            // an unmapped type reads StoreDefaultConfigFile.
            return DeserializeXml<T>(s_xmlLocations.ContainsKey(key) ? s_xmlLocations[key] : FilePaths.StoreDefaultConfigFile);
        }

        internal static T DeserializeXml<T>(string xmlFilePath)
        {
            try
            {
                // A missing file is only logged as information and yields default, not an error.
                if (!File.Exists(xmlFilePath))
                {
                    Logging.LogInformation($"{nameof(DeserializeXml)} Path:{xmlFilePath} does not exists.");
                    return default;
                }

                // The reader is disposed when the block ends, so the stream is used only within
                // this call.
                using (var sr = new StreamReader(xmlFilePath))
                {
                    return DeserializeStream<T>(sr.BaseStream);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError($"{nameof(DeserializeXml)} Path:{xmlFilePath} Exception:{ex}");
                return default;
            }
        }

        internal static T DeserializeStream<T>(Stream stream)
        {
            try
            {
                if (stream == null)
                {
                    Logging.LogInformation($"{nameof(DeserializeStream)} Stream is Empty.");
                    return default;
                }

                // A serializer is built per call; malformed XML or a root element that does not
                // match T makes Deserialize throw InvalidOperationException, which is caught
                // below.
                var serializer = new XmlSerializer(typeof(T));
                return (T)serializer.Deserialize(stream);
            }
            catch (Exception ex)
            {
                Logging.LogError($"{nameof(DeserializeStream)} Exception:{ex}");
                return default;
            }
        }
    }
}
