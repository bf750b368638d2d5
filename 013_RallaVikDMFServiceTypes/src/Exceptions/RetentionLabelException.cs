/*
 * Exception built from a message alone; [Serializable] and the protected serialization constructor
 * let formatters restore it from SerializationInfo.
 */
using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.Exceptions
{
    [Serializable]
    public class RetentionLabelException : Exception
    {
        public RetentionLabelException(string message) : base(message) { }
        protected RetentionLabelException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
