/*
 * Site list that Json.NET handles through ResultsConverter as Results<Web>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<Webs, Web>))]
    public class Webs : Results<Web>
    {}
}
