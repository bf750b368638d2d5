/*
 * Parses a term set reference of the form {id:group:set} and returns its term group or term set
 * name. The constructor records whether the value uses the site collection term group token. It
 * also builds a copy with that token's braces removed, so the brace checks can apply. Each getter
 * validates the whole value, splits it on colons and returns the trimmed token at the requested
 * position. Every failure comes out as an ApplicationException naming the token index.
 */
using System;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public class TermSetId_Value
    {
        private const char _colon_Delimiter = ':';
        private const char _starting_Brace = '{';
        private const char _ending_Brace = '}';
        private readonly string _rawValue;
        public readonly bool IsSiteCollection;
        private readonly string _compatibleValue;
        readonly string siteCollection_TermGroup_Substitute = "{sitecollectiontermgroupname}";


        public TermSetId_Value(string rawValue)
        {
            _rawValue = rawValue;
            // The token is matched regardless of case. IsSiteCollection is true only when the
            // token is found at an index above zero. Example:
            // "{id:{SiteCollectionTermGroupName}:Docs}" finds it at 4 and becomes
            // "{id:sitecollectiontermgroupname:Docs}".
            int indexOfSearch = _rawValue.IndexOf(siteCollection_TermGroup_Substitute, StringComparison.OrdinalIgnoreCase);
            IsSiteCollection = indexOfSearch > 0;
            _compatibleValue = IsSiteCollection
                ? _rawValue.Substring(0, indexOfSearch) + "sitecollectiontermgroupname" +
                  _rawValue.Substring(indexOfSearch + siteCollection_TermGroup_Substitute.Length)
                : rawValue;
        }

        public string Get_TermGroup_Name()
        {
            // For the example above this returns "sitecollectiontermgroupname", always in lower
            // case because the replacement text is fixed.
            return Get_TokenValue(1, "TermGroup Name");
        }

        public string Get_TermSet_Name()
        {
            return Get_TokenValue(2, "TermSet Name");
        }

        /// <summary>
        /// Checks run in order and the first to fail decides the message: blank value, then brace
        /// counts and positions, then colons.
        /// </summary>
        private string Get_TokenValue(int tokenIndex, string propertyName)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(_compatibleValue))
                {
                    throw new ApplicationException("TermSetId's value is missing");
                }

                // Exactly one '{' may appear, and it must be at index 0. With the next checks,
                // this means braces only wrap the whole value.
                if (Get_Instances_of_Character_In_String(_compatibleValue, _starting_Brace) != 1)
                {
                    throw new ApplicationException(string.Format(
                        "TermSetId's value is invalid, the value must contain one starting '{0}' brace",
                        _starting_Brace));
                }

                if (_compatibleValue.IndexOf(_starting_Brace) != 0)
                {
                    throw new ApplicationException(string.Format(
                        "TermSetId's value is invalid, the value must start with a '{0}' brace", _starting_Brace));
                }

                if (Get_Instances_of_Character_In_String(_compatibleValue, _ending_Brace) != 1)
                {
                    throw new ApplicationException(string.Format(
                        "TermSetId's value is invalid, the value must contain one ending '{0}' brace", _ending_Brace));
                }

                // Once the single '}' is confirmed, it must be the last character.
                if (_compatibleValue.IndexOf(_ending_Brace) != _compatibleValue.Length - 1)
                {
                    throw new ApplicationException(string.Format(
                        "TermSetId's value is invalid, the value must end with a '{0}' brace", _ending_Brace));
                }

                //
                // Strip the brace characters
                //
                string formattedCompatibleValue = Get_Formatted_CompatibleValue();

                //
                //
                // Split the cleansed value into tokens
                //
                //
                if (formattedCompatibleValue.Contains(_colon_Delimiter) == false)
                {
                    throw new ApplicationException(string.Format(
                        "TermSetId has an invalid value of '{0}', the value does not contain a '{1}' colon",
                        formattedCompatibleValue, _colon_Delimiter));
                }

                // Example: "id:group:Docs" splits into three tokens. "id:Docs" or "id:a:b:c" gives
                // two or four tokens and fails the next check.
                string[] list = formattedCompatibleValue.Split(_colon_Delimiter);

                if (list.Length != 3)
                {
                    throw new ApplicationException(string.Format(
                        "TermSetId has an invalid value of '{0}', the value must contain two '{1}' colons",
                        formattedCompatibleValue, _colon_Delimiter));
                }

                // Only 1 and 2 are accepted; index 0 holds the term group id, which this class
                // never returns.
                if (tokenIndex == 1 ||
                    tokenIndex == 2) //We skip index 0 because we want to ignore the TermGroup Id element.
                {
                    // The token is trimmed, so " Docs " returns "Docs", and an all-space token
                    // counts as missing.
                    string termGroupName = list[tokenIndex].Trim();

                    if (termGroupName.Length == 0)
                    {
                        throw new ApplicationException("TermSetId has an invalid value of '" +
                                                       formattedCompatibleValue +
                                                       "', the '" + propertyName + "' is missing");
                    }

                    return termGroupName;
                }
                else
                {
                    throw new ApplicationException(string.Format("TokenIndex of '{0}' is invalid", tokenIndex));
                }
            }
            catch (Exception exception)
            {
                // The catch also wraps this method's own exceptions, so every message gains the
                // method name, token index and property name.
                throw new ApplicationException(string.Format(
                    "TermSetId_Value.Get_TokenValue(tokenIndex={0};propertyName='{1}') failed. ${2}", tokenIndex,
                    propertyName, exception.Message));
            }
        }

        private string Get_Formatted_CompatibleValue()
        {
            if (string.IsNullOrWhiteSpace(_compatibleValue))
            {
                return string.Empty;
            }

            // Removes every brace. Get_TokenValue calls this only after checking that exactly the
            // opening and closing braces remain.
            string cleansedValue = _compatibleValue.Replace(((char) _starting_Brace).ToString(), string.Empty)
                .Replace(((char) _ending_Brace).ToString(), string.Empty);

            return cleansedValue;
        }

        private int Get_Instances_of_Character_In_String(string value, char character)
        {
            if (value == null)
            {
                return 0;
            }

            // Counts occurrences as parts minus one: "{a}" split on '{' gives two parts, so one
            // brace.
            return value.Split(character).Length - 1;
        }
    }
}
