using System;

namespace RallaVik.Solutions.Provisioning.Utilities
{
    /// <summary>
    /// Raised by the utility helpers, wrapping the failure that caused it.
    /// </summary>
    [Serializable]
    public class UtilitiesException : Exception
    {
        public UtilitiesException(string message, Exception innerException) : base(message, innerException) { }

        protected UtilitiesException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
