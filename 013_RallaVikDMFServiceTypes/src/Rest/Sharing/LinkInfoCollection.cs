/*
 * Sharing link list that Json.NET handles through ResultsConverter as Results<LinkInfo>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    [JsonConverter(typeof(ResultsConverter<LinkInfoCollection, LinkInfo>))]
    public class LinkInfoCollection : Results<LinkInfo>
    {}
}
