/*
 * Result row list that Json.NET handles through ResultsConverter as Results<Row>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Search
{
    [JsonConverter(typeof(ResultsConverter<Rows, Row>))]
    public class Rows : Results<Row>
    {}
}
