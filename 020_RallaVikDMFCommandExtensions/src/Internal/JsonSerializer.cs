/*
 * Reads JSON files into typed objects with Json.NET. The shared settings ignore JSON members that
 * have no matching property and keep date-like strings as strings.
 */
using Microsoft.SharePoint.Client;
using RallaVik.DMF.Interop;
using Newtonsoft.Json;
using System;
using System.IO;
using File = System.IO.File;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    internal static class JsonSerializer
    {
        private static readonly JsonSerializerSettings s_deserializationSettings = new JsonSerializerSettings()
        {
            MissingMemberHandling = MissingMemberHandling.Ignore,
            DateParseHandling = DateParseHandling.None
        };

        /// <summary>
        /// Returns false when the file is missing (logged as information) or when the content
        /// deserializes to null, such as the literal null. It also returns false when reading or
        /// parsing throws, which is logged as an error and leaves the result at default.
        /// </summary>
        internal static bool TryDeserializeFromFile<T>(string filePath, out T result)
        {
            try
            {
                if (!File.Exists(filePath))
                {
                    Logging.LogInformation($"Json file \"{filePath}\" does not exist.");
                    result = default(T);
                    return false;
                }

                result = DeserializeFromFile<T>(filePath);
                return result != null;
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                result = default;
                return false;
            }
        }

        /// <summary>
        /// Exceptions from reading or parsing propagate to the caller.
        /// </summary>
        internal static T DeserializeFromFile<T>(string filePath)
        {
            string rawJson = File.ReadAllText(filePath);
            return DeserializeJson<T>(rawJson);
        }

        internal static T DeserializeJson<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json, s_deserializationSettings);
        }
    }
}
