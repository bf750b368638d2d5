/*
 * Context information in two shapes. ContextInfoData holds the values directly. ContextInfo nests
 * the same values under GetContextWebInformation and forwards each flat property to that nested
 * object, so both shapes implement IContextInfoData.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class ContextInfo : IContextInfoData
    {
        /// <summary>
        /// Created up front so the forwarding properties work on a new instance; assigning null
        /// here makes every forwarding getter and setter throw NullReferenceException.
        /// </summary>
        public ContextInfoData GetContextWebInformation { get; set; } = new ContextInfoData();

        public int FormDigestTimeoutSeconds { get => GetContextWebInformation.FormDigestTimeoutSeconds; set => GetContextWebInformation.FormDigestTimeoutSeconds = value; }
        public string FormDigestValue { get => GetContextWebInformation.FormDigestValue; set => GetContextWebInformation.FormDigestValue = value; }
        public string LibraryVersion { get => GetContextWebInformation.LibraryVersion; set => GetContextWebInformation.LibraryVersion = value; }
        public string SiteFullUrl { get => GetContextWebInformation.SiteFullUrl; set => GetContextWebInformation.SiteFullUrl = value; }
        public SupportedSchemaVersions SupportedSchemaVersions { get => GetContextWebInformation.SupportedSchemaVersions; set => GetContextWebInformation.SupportedSchemaVersions = value; }
        public string WebFullUrl { get => GetContextWebInformation.WebFullUrl; set => GetContextWebInformation.WebFullUrl = value; }
    }

    public class ContextInfoData : RestObject, IContextInfoData
    {
        public int FormDigestTimeoutSeconds { get; set; }
        public string FormDigestValue { get; set; }
        public string LibraryVersion { get; set; }
        public string SiteFullUrl { get; set; }
        /// <summary>
        /// Starts as an empty collection, so SupportedSchemaVersions is non-null unless it is set
        /// to null.
        /// </summary>
        public SupportedSchemaVersions SupportedSchemaVersions { get; set; } = new SupportedSchemaVersions();
        public string WebFullUrl { get; set; }
    }

    [JsonConverter(typeof(ResultsConverter<SupportedSchemaVersions, string>))]
    public class SupportedSchemaVersions : Results<string>
    {
    }
}
