/*
 * Context-info fields: the form digest value and its timeout in seconds, library and schema
 * versions, and full site and web URLs.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    public interface IContextInfoData
    {
        int FormDigestTimeoutSeconds { get; set; }
        string FormDigestValue { get; set; }
        string LibraryVersion { get; set; }
        string SiteFullUrl { get; set; }
        SupportedSchemaVersions SupportedSchemaVersions { get; set; }
        string WebFullUrl { get; set; }
    }
}
