/*
 * One field entry in a validate-and-update exchange: name, value, error state and an optional item
 * id.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
   
    public class  ValidateUpdateListItemField
    {
        public string ErrorMessage { get; set; }

        public string FieldName { get; set; }

        public string FieldValue { get; set; }

        public bool HasException { get; set; }

        public int? ItemId { get; set; }

    }
}
