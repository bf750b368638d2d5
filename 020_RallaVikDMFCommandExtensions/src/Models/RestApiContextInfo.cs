/*
 * Models a context-information reply: a form digest with its timeout in seconds, the library
 * version, and the full site and web URLs.
 */
namespace RallaVik.DMF.CommandExtensions.Models
{
    public class ContextInfo
    {
        public ContextWebInformation GetContextWebInformation { get; set; }
    }

    public class ContextWebInformation
    {
        public int FormDigestTimeoutSeconds { get; set; }

        public string FormDigestValue { get; set; }

        public string LibraryVersion { get; set; }

        public string SiteFullUrl { get; set; }

        public string WebFullUrl { get; set; }
    }
}
