/*
 * Binds an error body nested as odata.error, then message, then value; each level is pre-created,
 * so Value reads as an empty string when members are absent.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class ErrorWrapper
    {
        [JsonProperty("odata.error")]
        public OdataError OdataError { get; set; } = new OdataError();
    }

    public class OdataError
    {
        [JsonProperty("message")]
        public ErrorMessage Message { get; set; } = new ErrorMessage();
    }

    public class ErrorMessage
    {
        [JsonProperty("value")]
        public string Value { get; set; } = string.Empty;
    }
}
