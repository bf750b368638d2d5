/*
 * An exception that carries only a message; the protected constructor lets binary serialization
 * rebuild it from SerializationInfo.
 */
using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.Exceptions
{
    [Serializable]
    public class InvalidLicenseException : Exception
    {
        public InvalidLicenseException(string message) : base(message) { }
        protected InvalidLicenseException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
