/*
 * Data-contract shape for a JSON reply whose root has a d property wrapping
 * GetContextWebInformation, which holds the form digest value and its timeout, the site and web
 * URLs, the library version and the supported schema versions. Member names serve as wire names
 * because no DataMember sets Name, which is why d and results stay lowercase.
 */
using System.Runtime.Serialization;

namespace RallaVik.SharePoint.WebServices.Core
{
    [DataContract]
    public class SPContextInfo
    {
        [DataContract]
        public class D
        {
            [DataMember]
            public ContextWebInformation GetContextWebInformation { get; set; }
        }

        [DataContract]
        public class ContextWebInformation
        {
            [DataMember]
            public int FormDigestTimeoutSeconds { get; set; }
            [DataMember]
            public string FormDigestValue { get; set; }
            [DataMember]
            public string LibraryVersion { get; set; }
            [DataMember]
            public string SiteFullUrl { get; set; }
            [DataMember]
            public SchemaVersions SupportedSchemaVersions { get; set; }
            [DataMember]
            public string WebFullUrl { get; set; }
        }

        [DataContract]
        public class SchemaVersions
        {
            [DataMember]
            public string[] results { get; set; }
        }

        [DataMember]
        public D d { get; set; }
    }
}
