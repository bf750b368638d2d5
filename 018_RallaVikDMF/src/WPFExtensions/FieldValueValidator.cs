using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Checks field values before they are saved to a location: a required field needs a value,
    /// and the Validating handlers (custom fields) must accept it.
    /// </summary>
    public static class FieldValueValidator
    {
        public static Result Validate(List<FieldValue> fieldValues, string url, Server server)
        {
            var result = new Result();
            foreach (var fieldValue in fieldValues ?? new List<FieldValue>())
            {
                var args = new FieldValueValidatingEventArgs { IsValid = true };
                fieldValue.OnValidating(args);
                bool hasValue = !string.IsNullOrEmpty(fieldValue.DisplayValue) || fieldValue.SelectedChoices.Any() || fieldValue.SelectedPeople?.Count > 0;
                if (!args.IsValid || (fieldValue.Field.Required && !fieldValue.Field.ReadOnly && !hasValue))
                    result.InvalidValues.Add(fieldValue);
            }
            return result;
        }

        public class Result
        {
            public List<FieldValue> InvalidValues { get; } = new List<FieldValue>();

            public bool Valid => InvalidValues.Count == 0;
        }
    }
}
