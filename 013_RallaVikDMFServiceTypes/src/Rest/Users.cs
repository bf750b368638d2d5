/*
 * User list that Json.NET handles through ResultsConverter as Results<User>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<Users, User>))]
    public class Users : Results<User>
    {}
}
