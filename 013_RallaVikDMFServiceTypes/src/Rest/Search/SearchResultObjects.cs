/*
 * Untyped result list that Json.NET handles through ResultsConverter as Results<object>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Search
{
    [JsonConverter(typeof(ResultsConverter<SearchResultObjects, object>))]
    public class SearchResultObjects : Results<object>
    {
    }
}
