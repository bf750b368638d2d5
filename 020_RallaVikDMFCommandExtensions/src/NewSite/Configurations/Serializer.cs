/*
 * Reads configuration objects from XML files. LoadFromXml looks up a file path for the requested
 * type in a static table and passes it to DeserializeXml, which opens the file and hands its
 * stream to DeserializeStream for XmlSerializer. Any failure is logged and yields default(T),
 * which is null for classes, instead of throwing.
 */
using RallaVik.DMF.CommandExtensions.NewSite.Utilities;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewSite.Configurations {
    internal static class Serializer {
        private static readonly Dictionary<Type, string> s_xmlLocations = new Dictionary<Type, string> {
            {typeof(NewSiteConfiguration), FilePaths.NewSiteStorePath }
        };

        internal static T LoadFromXml<T>() {
            var type = typeof(T);
            // Types not in the table fall back to the same new-site store path, so every type
            // currently reads that one file.
            return DeserializeXml<T>(s_xmlLocations.ContainsKey(type) ? s_xmlLocations[type] : FilePaths.NewSiteStorePath);
        }



        private static T DeserializeXml<T>(string xmlFilePath) {
            try {
                if (!File.Exists(xmlFilePath)) {
                    // A missing file is logged as information only, not treated as an error.
                    Logging.LogInformation($"DeserializeXml Path:{xmlFilePath} does not exists.");
                    return default(T);
                }

                // Disposing the reader after deserialization also closes its underlying stream.
                using (StreamReader reader = new StreamReader(xmlFilePath)) {
                    return DeserializeStream<T>(reader.BaseStream);
                }
            } catch (Exception exception) {
                Logging.LogError($"{nameof(DeserializeXml)} Path:{xmlFilePath} Exception:{exception}");
                return default(T);
            }
        }

        private static T DeserializeStream<T>(Stream stream) {
            try {
                if (stream == null) {
                    Logging.LogInformation($"DeserializeStream Stream is Empty.");
                    return default(T);
                }

                // A new serializer is built for typeof(T) on every call.
                XmlSerializer xmlSerializer = new XmlSerializer(typeof(T));

                return (T)xmlSerializer.Deserialize(stream);
            } catch (Exception exception) {
                Logging.LogError($"{nameof(DeserializeStream)} Exception:{exception}");
                return default(T);
            }
        }
    }
}
