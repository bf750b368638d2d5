/*
 * Parses a TermSetId value of the form "{x:Group:Set}" into its term group name and term set name.
 * The constructor first checks for the "{sitecollectiontermgroupname}" placeholder and rewrites it
 * without braces. The value then has only its outer pair of braces, which the brace checks in
 * GetTokenValue require. For example, "{ab:{SiteCollectionTermGroupName}:Colors}" becomes
 * "{ab:sitecollectiontermgroupname:Colors}". GetTermGroupName then returns
 * "sitecollectiontermgroupname" and GetTermSetName returns "Colors".
 */
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Linq;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    public class TermSetIdValue {
        //#################### Private Constants - START ####################
        private const char ColonDelimiter = ':';
        private const char StartingBrace = '{';
        private const char EndingBrace = '}';
        //#################### Private Constants - START ####################

        //#################### Public Fields ####################
        public readonly bool IsSiteCollection;

        //#################### Private Fields ####################
        private readonly string _compatibleValue;
        private readonly string _siteCollectionTermGroupSubstitute = "{sitecollectiontermgroupname}";

        //#################### Constructor ####################
        public TermSetIdValue(string rawValue) {
            // The search ignores case, but the match counts only when it starts after the first
            // character; a placeholder at index 0 leaves IsSiteCollection false and the value
            // unchanged.
            int index = rawValue.IndexOf(_siteCollectionTermGroupSubstitute, StringComparison.OrdinalIgnoreCase);
            IsSiteCollection = index > 0;
            // Converting the value from DMF schema (support for placeholders) to one used by PnP
            _compatibleValue = IsSiteCollection ? rawValue.Substring(0, index) + "sitecollectiontermgroupname" + rawValue.Substring(index + _siteCollectionTermGroupSubstitute.Length) : rawValue;
        }


        public string GetTermGroupName() { return GetTokenValue(1, "TermGroup Name"); }

        public string GetTermSetName() { return GetTokenValue(2, "TermSet Name"); }

        /// <summary>
        /// The checks run on every call in a fixed order: the value is present, it has exactly one
        /// "{" and that brace is first, it has exactly one "}" and that brace is last, and it holds
        /// exactly two colons. Only indexes 1 and 2 are accepted, and the part is trimmed and must
        /// not be empty. Any failure, including these checks' own exceptions, is caught and thrown
        /// again as a ProvisioningException whose message names the method and its arguments.
        /// </summary>
        private string GetTokenValue(int tokenIndex, string propertyName) {
            try {
                if (string.IsNullOrWhiteSpace(_compatibleValue)) {
                    throw new ProvisioningException("TermSetId's value is missing");
                }
                if (GetInstancesOfCharacterInString(_compatibleValue, StartingBrace) != 1) {
                    throw new ProvisioningException($"TermSetId's value is invalid, the value must contain one starting '{StartingBrace}' brace");
                }
                if (_compatibleValue.IndexOf(StartingBrace) != 0) {
                    throw new ProvisioningException($"TermSetId's value is invalid, the value must start with a '{StartingBrace}' brace");
                }
                if (GetInstancesOfCharacterInString(_compatibleValue, EndingBrace) != 1) {
                    throw new ProvisioningException($"TermSetId's value is invalid, the value must contain one ending '{EndingBrace}' brace");
                }
                if (_compatibleValue.IndexOf(EndingBrace) != _compatibleValue.Length - 1) {
                    throw new ProvisioningException($"TermSetId's value is invalid, the value must end with a '{EndingBrace}' brace");
                }
                var valueSansBraces = GetFormattedCompatibleValue();
                if (!valueSansBraces.Contains(ColonDelimiter)) {
                    throw new ProvisioningException($"TermSetId has an invalid value of '{valueSansBraces}', the value does not contain a '{ColonDelimiter}' colon");
                }
                var termSetIdValues = valueSansBraces.Split(ColonDelimiter);
                // Splitting on ':' must give exactly three parts, so "a:b:c:d" is rejected as well
                // as "a:b".
                if (termSetIdValues.Length != 3) {
                    throw new ProvisioningException($"TermSetId has an invalid value of '{valueSansBraces}', the value must contain two '{ColonDelimiter}' colons");
                }
                if (tokenIndex == 1 || tokenIndex == 2) {
                    var rtn = termSetIdValues[tokenIndex].Trim();
                    if (rtn.Length == 0) {
                        throw new ProvisioningException($"TermSetId has an invalid value of '{valueSansBraces}', the '{propertyName}' is missing");
                    }
                    return rtn;
                }
                throw new ProvisioningException($"TokenIndex of '{tokenIndex}' is invalid");
            } catch (Exception e) {
                throw new ProvisioningException($"{this.GetType().Name}.{MethodBase.GetCurrentMethod().Name}(tokenIndex={tokenIndex};propertyName='{propertyName}') failed. ${e.Message}");
            }
        }

        /// <summary>
        /// Removes every brace, not only the outer pair; GetTokenValue has already confirmed that
        /// exactly one of each exists.
        /// </summary>
        private string GetFormattedCompatibleValue() {
            if (string.IsNullOrWhiteSpace(_compatibleValue)) {
                return string.Empty;
            }
            return _compatibleValue.Replace(StartingBrace.ToString(), string.Empty).Replace(EndingBrace.ToString(), string.Empty);
        }

        private int GetInstancesOfCharacterInString(string value, char character) {
            if (value == null) {
                return 0;
            }
            // Splitting gives one more piece than there are separators: "{a}" split on '{' gives
            // ["", "a}"], a count of 1.
            return value.Split(character).Length - 1;
        }
    }
}
