/*
 * Reads and writes one object as JSON text in a file through Newtonsoft.Json, turning every
 * failure into a false return rather than an exception. The two public Try methods are the only
 * entry points. Reading goes from file to text to object through the private helpers, and writing
 * goes from object to text to file.
 */
using System.IO;
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes
{
    public static class JsonSerializer
    {
        /// <summary>
        /// These settings are used only when reading. Unknown JSON properties are skipped instead
        /// of failing, and date-like strings stay strings rather than becoming DateTime when the
        /// target is untyped. Writing uses the default settings.
        /// </summary>
        private static readonly JsonSerializerSettings s_deserializationSettings = new JsonSerializerSettings
        {
            MissingMemberHandling = MissingMemberHandling.Ignore,
            DateParseHandling = DateParseHandling.None
        };

        /// <summary>
        /// Returns false with default(T) when the file is absent, when reading or parsing throws,
        /// or when the JSON decodes to null, for example a file holding just null.
        /// </summary>
        public static bool TryDeserializeFromFile<T>(string filePath, out T result)
        {
            try
            {
                if (!File.Exists(filePath))
                {
                    result = default(T);
                    return false;
                }
                result = DeserializeFromFile<T>(filePath);
                return result != null;
            }
            catch
            {
                result = default(T);
                return false;
            }
        }

        /// <summary>
        /// Overwrites any existing file with the full JSON text. Any exception from serializing or
        /// writing is swallowed and reported as false.
        /// </summary>
        public static bool TrySerializeToFile<T>(string filePath, T value)
        {
            try
            {
                var json = SerializeJson(value);
                File.WriteAllText(filePath, json);
                return true;
            }
            catch
            {
                return false;
            }
        }

        private static T DeserializeFromFile<T>(string filePath)
        {
            return DeserializeJson<T>(File.ReadAllText(filePath));
        }

        private static T DeserializeJson<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json, s_deserializationSettings);
        }

        private static string SerializeJson<T>(T value)
        {
            return JsonConvert.SerializeObject(value);
        }
    }
}
