/*
 * Content type records: ContentTypes is a Results collection of ContentType (name, schema XML,
 * string id) bound through ResultsConverter; ContentTypeId holds only a string value.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<ContentTypes, ContentType>))]
    public class ContentTypes : Results<ContentType>
    {
    }

    public class ContentType : RestObject
    {
        public string Name { get; set; }
        public string SchemaXml { get; set; }
        public string StringId { get; set; }
    }

    public class ContentTypeId : RestObject
    {
        public string StringValue { get; set; }
    }
}
