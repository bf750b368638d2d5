using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.PnpCore
{
    /// <summary>
    /// Raised when no valid licence is found for the operation.
    /// </summary>
    [Serializable]
    public class UnlicensedException : Exception
    {
        public UnlicensedException(string message) : base(message) { }

        protected UnlicensedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
