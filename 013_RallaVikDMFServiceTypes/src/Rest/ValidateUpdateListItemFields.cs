/*
 * Request body that lists field values for validate-and-update. ToString serializes it as a single
 * formValues array in compact JSON, leaving out null members such as an unset ItemId.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    public class ValidateUpdateListItemFields
    {
        public override string ToString()
        {
            var settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            };
            return JsonConvert.SerializeObject(this, Formatting.None, settings);
        }

        public List<ValidateUpdateListItemField> formValues { get; } = new List<ValidateUpdateListItemField>();
    }
}
