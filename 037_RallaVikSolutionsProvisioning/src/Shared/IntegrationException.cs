using System;

namespace RallaVik.Solutions.Provisioning.Shared
{
    /// <summary>
    /// Raised when the provisioning engine cannot be loaded or bound by reflection.
    /// </summary>
    [Serializable]
    public class IntegrationException : Exception
    {
        public IntegrationException(string message) : base(message) { }

        protected IntegrationException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
