/*
 * PackageProcessor throws this exception type to wrap provisioning, template, export and
 * discrepancy failures. It is marked Serializable, and the protected constructor and GetObjectData
 * override pass serialization straight to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.PnpCore
{
    [Serializable]
    public class ProvisioningException : Exception
    {
        public ProvisioningException() { }

        public ProvisioningException(string message) : base(message) { }

        public ProvisioningException(string message, Exception innerException) : base(message, innerException) { }

        protected ProvisioningException(SerializationInfo info, StreamingContext context) : base(info, context) { }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
        }
    }
}
