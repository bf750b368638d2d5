using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    /// <summary>
    /// Checks names and numbers of new libraries, sites and site collections against the configured Validation rules
    /// and the characters SharePoint refuses.
    /// </summary>
    internal static class ValidationHelper
    {
        private static readonly char[] s_illegalTitleCharacters = { '\\', '/', ':', '*', '?', '"', '<', '>', '|', '#', '{', '}', '%', '~', '&' };

        private static readonly char[] s_illegalUrlSegmentCharacters = { '\\', '/', ':', '*', '?', '"', '<', '>', '|', '#', '{', '}', '%', '~', '&', ' ' };

        internal static bool PassesValidation(string value, string regexExpression)
        {
            return Regex.IsMatch(value ?? string.Empty, regexExpression);
        }

        internal static bool TitleContainsIllegalCharacters(string title)
        {
            return title.IndexOfAny(s_illegalTitleCharacters) >= 0;
        }

        internal static bool UrlSegmentContainsIllegalCharacters(string segment)
        {
            return segment.IndexOfAny(s_illegalUrlSegmentCharacters) >= 0 || segment.StartsWith(".") || segment.EndsWith(".");
        }

        /// <summary>
        /// Applies the enabled rules (NAME always, NUMBER when a number is given); the first failing rule is logged
        /// with its message and gives false. Otherwise the leaf URL is the user's number as typed, or the prefix
        /// plus the generated number.
        /// </summary>
        internal static bool TryExecutePostValidationCommands(List<ValidationModel> validationModels, string name, string number, bool numberProvidedByUser, string leafUrlPrefix, out PostValidationResult postValidationResult)
        {
            postValidationResult = null;
            foreach (var validationModel in (validationModels ?? new List<ValidationModel>()).Where(v => !v.Disabled && !string.IsNullOrWhiteSpace(v.ValidationRegexExpression)))
            {
                string value = validationModel.PropertyName?.ToUpper() == "NAME" ? name : validationModel.PropertyName?.ToUpper() == "NUMBER" ? number : null;
                if (value != null && !PassesValidation(value, validationModel.ValidationRegexExpression))
                {
                    Logging.LogError($"'{value}' fails the {validationModel.PropertyName} validation. {validationModel.ErrorMessage}");
                    return false;
                }
            }

            string leafUrl = numberProvidedByUser ? number : leafUrlPrefix + number;
            postValidationResult = new PostValidationResult(name, number, leafUrl, numberProvidedByUser);
            return true;
        }
    }
}
