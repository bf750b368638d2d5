/*
 * Reads an XML file and turns it into an object of the requested type with XmlSerializer. Errors
 * are logged rather than thrown, and the default value of the type is returned instead. The one
 * exception is the case the caller asks to fail hard.
 */
using System;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection
{
    static class Serializer
    {
        /// <summary>
        /// When the file exists but does not deserialise, the inner method has already logged the
        /// error and returns default, and that default is returned here without any throw. The
        /// catch below only sees failures from reading the file. After such a failure, control
        /// falls through to the missing-file handling. With throwIfMissing set, that means a
        /// FileNotFoundException is thrown even though the file exists.
        /// </summary>
        internal static T DeserialiseFile<T>(string filePath, bool throwIfMissing) where T : new()
        {
            if (File.Exists(filePath))
            {
                try
                {
                    return DeserialiseString<T>(File.ReadAllText(filePath)); ;
                }
                catch (Exception ex)
                {
                    Logging.LogError(ex);
                }
            }

            if (throwIfMissing)
                throw new FileNotFoundException($"File not found: '{filePath}'.");

            return default(T);
        }

        /// <summary>
        /// Re-encodes the text as UTF-8 and reads it back through a StreamReader. A new
        /// XmlSerializer is built for T on every call.
        /// </summary>
        private static T DeserialiseString<T>(string data)
        {
            try
            {
                using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(data)))
                using (var tr = new StreamReader(ms))
                {
                    var serializer = new XmlSerializer(typeof(T));
                    return (T)serializer.Deserialize(tr);
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }

            return default(T);
        }
    }
}
