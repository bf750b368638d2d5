/*
 * Declares a WCF service contract for sending telemetry: named events, traces with string property
 * maps, exception data, and a switch that turns collection off. Every member is an operation, so
 * each call goes across the service boundary.
 */
namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    using System;
    using System.Collections.Generic;
    using System.ServiceModel;

    [ServiceContract(Namespace = "http://vendor.example/localservices")]
    public interface ITelemetryService
    {
        [OperationContract]
        void CheckReady();
        [OperationContract]
        void TrackEvent(string eventName);
        [OperationContract]
        void TrackEventWithProperties(string eventName, IDictionary<string, string> properties);

        [OperationContract]
        void TrackTraceWithProperties(string message, IDictionary<string, string> properties);

        [OperationContract]
        void DisableTelemetry(bool disableTelemetry);

        /// <summary>
        /// The exception arrives as raw bytes, with its type's full name passed as a separate
        /// string.
        /// </summary>
        [OperationContract]
        void TrackException(Byte[] exceptionData, string exceptionTypeFullName, IDictionary<string, string> properties);
    }
}
