/*
 * Wraps RenderParameters as the 'parameters' member of a request body and serializes it to compact
 * JSON with null properties left out.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest.Rldas {
    public class RequestBody {
        public RequestBody() { }
        /// <summary>
        /// A null argument replaces the default instance, and 'parameters' then drops out of the
        /// JSON.
        /// </summary>
        public RequestBody(RenderParameters param) {
            parameters = param;
        }

        public RenderParameters parameters { get; } = new RenderParameters();

        public override string ToString() {
            var settings = new JsonSerializerSettings {
                NullValueHandling = NullValueHandling.Ignore
            };
            return JsonConvert.SerializeObject(this, Formatting.None, settings);
        }
    }
}
