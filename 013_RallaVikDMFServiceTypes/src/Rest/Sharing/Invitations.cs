/*
 * Untyped invitation list that Json.NET handles through ResultsConverter as Results<object>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    [JsonConverter(typeof(ResultsConverter<Invitations, object>))]
    public class Invitations : Results<object>
    {}
}
