/*
 * Keeps an operation's arguments keyed by upper-case property name and reads them back as trimmed
 * strings, range-checked integers or booleans. The integer and boolean readers go through
 * GetStringProperty, so a missing value follows one rule everywhere: it throws when the value is
 * required and gives null when it is not. The dictionary uses the default case-sensitive comparer,
 * so callers must ask with upper-case names such as "URL".
 */
using System;
using System.Collections.Generic;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public class OperationArguments: Dictionary<string, OperationArgument>
    {
        public void AddArgument(OperationArgument argument)
        {
            // Two arguments that differ only in case or in their first character, such as "-url"
            // and "/URL", map to the same key, and the second Add throws ArgumentException.
            Add(argument.PropertyHashCode, argument);
        }

        public OperationType OperationType { get; private set; }


        public OperationArguments(OperationType operationType)
        {
            OperationType = operationType;
        }


        /// <summary>
        /// A blank value counts as missing only when it is required. When it is optional, a
        /// whitespace value comes back trimmed, that is as an empty string.
        /// </summary>
        public string GetStringProperty(string propertyName, bool throwIfMissing)
        {
            if (ContainsKey(propertyName))
            {
                var returnValue = this[propertyName].Value;

                if (string.IsNullOrWhiteSpace(returnValue) && throwIfMissing)
                {
                    throw new ArgumentException($"The property called '{propertyName}' cannot have an empty value.");
                }

                return returnValue?.Trim();
            }

            if (throwIfMissing)
            {
                throw new ArgumentException($"The property called '{propertyName}' has not been provided.");
            }

            return null;
        }


        public int? GetNullableIntegerProperty(string propertyName, bool throwIfMissing, int minValue, int maxValue)
        {
            var value = GetStringProperty(propertyName, throwIfMissing);
            // An optional value that is absent or blank gives null. A required one that is missing
            // or blank has already thrown inside GetStringProperty, so parsing below only sees
            // text.
            if (string.IsNullOrWhiteSpace(value) && !throwIfMissing)
            {
                return null;
            }

            // For example "1033" with range 1024 to 10266 returns 1033, "99999" parses but fails
            // the maximum check, and "abc" fails here.
            if (!int.TryParse(value, out var returnValue))
            {
                throw new ArgumentException($"Invalid integer '{value}' specified for '{propertyName}' property.");
            }

            if (returnValue < minValue)
            {
                throw new ArgumentException($"Invalid integer '{value}' specified for '{propertyName}' property, value must be greater than or equal to {minValue}.");
            }

            if (returnValue > maxValue)
            {
                throw new ArgumentException($"Invalid integer '{value}' specified for '{propertyName}' property, value must be less than or equal to {maxValue}.");
            }

            return returnValue;
        }


        public bool? GetNullableBooleanProperty(string propertyName, bool throwIfMissing)
        {
            var value = GetStringProperty(propertyName, throwIfMissing);
            if (string.IsNullOrWhiteSpace(value) && !throwIfMissing)
            {
                return null;
            }

            // bool.TryParse accepts "true" and "false" in any case. "1" and "0" are accepted as a
            // fallback, and anything else, such as "yes", throws.
            if (!bool.TryParse(value, out var returnValue))
            {
                if (!string.IsNullOrWhiteSpace(value))
                {
                    if (value.Equals("1"))
                    {
                        return true;
                    }
                    
                    if (value.Equals("0"))
                    {
                        return false;
                    }
                }

                throw new ArgumentException($"Invalid boolean '{value}' specified for '{propertyName}' property.");
            }

            return returnValue;
        }
    }
}
