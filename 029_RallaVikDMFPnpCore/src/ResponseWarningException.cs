using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.PnpCore
{
    /// <summary>
    /// A condition the caller is warned about (wrong input, unsupported target) rather than a
    /// provisioning failure; it is passed through unwrapped.
    /// </summary>
    [Serializable]
    public class ResponseWarningException : Exception
    {
        public ResponseWarningException(string message) : base(message) { }

        protected ResponseWarningException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
