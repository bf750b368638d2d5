/*
 * Validates a Field edited through a binding: required fields must not be empty, and URL fields
 * must hold an absolute URI. The Field is taken from the BindingExpression's DataItem, so any
 * other value or data item passes.
 */
using System;
using System.Collections;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Controls;
using RallaVik.DMF.PushFavorites.Management.Model;

namespace RallaVik.DMF.PushFavorites.Management
{
    public class FieldValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            var expression = value as BindingExpression;
            if (expression == null)
                return ValidationResult.ValidResult;

            var field = expression.DataItem as Field;
            if (field == null)
                return ValidationResult.ValidResult;

            string fieldValue = Convert.ToString(field.Value);

            // User and taxonomy values are lists, so for required ones a null value or an empty
            // list counts as missing. Other required fields fail when their text form is blank,
            // such as "  ".
            if (field.Required && (field.IsUserField() || field.IsTaxonomyField()) && (field.Value == null || (field.Value is IList list && list.Count == 0)))
                return new ValidationResult(false, "A value must be specified for this required field");
            else if (field.Required && string.IsNullOrWhiteSpace(fieldValue))
                return new ValidationResult(false, "A value must be specified for this required field");

            // A blank URL passes here and is left to the Required check. A relative path such as
            // "docs/a" fails because only absolute URIs are accepted.
            if (field.Type.Equals("URL", StringComparison.OrdinalIgnoreCase) && !string.IsNullOrWhiteSpace(fieldValue) && !Uri.TryCreate(fieldValue, UriKind.Absolute, out _))
                return new ValidationResult(false, "Value must be a URL");

            return ValidationResult.ValidResult;
        }
    }
}
