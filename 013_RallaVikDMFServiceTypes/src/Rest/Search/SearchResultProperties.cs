/*
 * Key-value list that Json.NET handles through ResultsConverter as Results<KeyValue>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Search
{
    [JsonConverter(typeof(ResultsConverter<SearchResultProperties, KeyValue>))]
    public class SearchResultProperties : Results<KeyValue>
    {
    }
}
