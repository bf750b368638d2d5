/*
 * Refiner list that Json.NET handles through ResultsConverter as Results<Refiner>.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Search
{
    [JsonConverter(typeof(ResultsConverter<Refiners, Refiner>))]
    public class Refiners : Results<Refiner>
    {}
}
