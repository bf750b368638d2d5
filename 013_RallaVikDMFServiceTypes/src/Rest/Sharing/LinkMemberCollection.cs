/*
 * Link member list that Json.NET handles through ResultsConverter as Results<ShareUser>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    [JsonConverter(typeof(ResultsConverter<LinkMemberCollection, ShareUser>))]
    public class LinkMemberCollection : Results<ShareUser>
    {}
}
