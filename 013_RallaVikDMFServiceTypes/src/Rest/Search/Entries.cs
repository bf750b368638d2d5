/*
 * Refinement entry list that Json.NET handles through ResultsConverter as Results<Entry>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Search
{
    [JsonConverter(typeof(ResultsConverter<Entries, Entry>))]
    public class Entries : Results<Entry>
    {}
}
