/*
 * One named argument. Property is the name without its first character, and PropertyHashCode is
 * its upper-case form, used as the lookup key.
 */
using System;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public class OperationArgument
    {
        public string PropertyHashCode
        {
            get { return Property.ToUpper(); }
        }

        public string Property { get; private set; }
        public string Name { get; private set; }
        public string Value { get; private set; }

        public OperationArgument(string name, string value)
        {
            Name = name;
            // For example "-Url" gives Property "Url" and key "URL"; an empty name makes Substring
            // throw.
            Property = name.Substring(1);
            Value = value;
        }
    }
}
