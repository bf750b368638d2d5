/*
 * View list that Json.NET handles through ResultsConverter as Results<View>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<Views, View>))]
    public class Views : Results<View>
    {}
}
