using System;

namespace System.Runtime.CompilerServices
{
    /// <summary>
    /// Attribute used to store nullable reference, value type annotations and tuple names.
    /// </summary>
    [System.AttributeUsage(
        AttributeTargets.Class |
            AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Event |
            AttributeTargets.Parameter | AttributeTargets.ReturnValue |
            AttributeTargets.GenericParameter,
        AllowMultiple = false,
        Inherited = false)]
    internal sealed class NullableAttribute : System.Attribute
    {
        /// <summary>
        /// Holds one flag per type position; the single-byte constructor covers the case where one
        /// flag applies to all.
        /// </summary>
        public readonly byte[] NullableFlags;

        public NullableAttribute(byte value)
        {
            NullableFlags = new byte[] { value };
        }

        /// <summary>
        /// Stores the given array itself, without copying it.
        /// </summary>
        public NullableAttribute(byte[] value)
        {
            NullableFlags = value;
        }
    }

    /// <summary>
    /// Attribute used to store default nullable reference, value type annotations and tuple names for a type, parameter, or member.
    /// </summary>
    [AttributeUsage(
        AttributeTargets.Class | AttributeTargets.Struct |
            AttributeTargets.Method | AttributeTargets.Interface | AttributeTargets.Delegate,
        AllowMultiple = false,
        Inherited = false)]
    internal sealed class NullableContextAttribute : Attribute
    {
        /// <summary>
        /// Default nullability flag for members of the attributed type or method that carry no
        /// NullableAttribute of their own.
        /// </summary>
        public readonly byte Flag;

        public NullableContextAttribute(byte value)
        {
            Flag = value;
        }
    }
}
