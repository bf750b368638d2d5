/*
 * Field-name list that Json.NET handles through ResultsConverter as Results<string>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<ViewFieldFields, string>))]
    public class ViewFieldFields : Results<string>
    {}
}
