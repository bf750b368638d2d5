using System;

namespace Microsoft.CodeAnalysis
{
    /// <summary>
    /// Used internally by C# features to indicate that the attributed type is used as an embedded pseudo-attribute
    /// and should be emitted into the compiled assembly.
    /// </summary>
    internal sealed class EmbeddedAttribute : Attribute
    {
        /// <summary>
        /// Parameterless so it can be applied without arguments.
        /// </summary>
        public EmbeddedAttribute()
        {
        }
    }
}
