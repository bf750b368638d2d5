/*
 * Builds the JSON body that wraps view XML: ToString and AsString produce a single viewXml member,
 * e.g. xml abc gives {"viewXml":"abc"}; a null xml gives {} because nulls are dropped.
 */
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class RenderListDataPostBody
    {
        public string viewXml { get; set; }
        public RenderListDataPostBody(string xml)
        {
            viewXml = xml;
        }

        public override string ToString()
        {
            var settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            };
            return JsonConvert.SerializeObject(this, Formatting.None, settings);
        }

        public static string AsString(string xml)
        {
            var pb = new RenderListDataPostBody(xml);
            return pb.ToString();
        }
    }
}
