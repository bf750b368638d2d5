/*
 * Singleton WCF endpoint for ITraceService whose private constructor leaves Current as the only
 * instance. CheckReady and the three write methods have empty bodies, so each call returns at once
 * and records nothing.
 */
using System;
using DMFUtilities;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System.ServiceModel;

namespace RallaVik.DMF.LocalService.Service
{
    [ServiceBehavior(
        InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false)]
    public class TraceService : ITraceService
    {
        #region Singleton members

        private TraceService()
        {
            
        }
        /// <summary>
        /// Created once when the type is initialised, so every caller of Current shares the same
        /// object.
        /// </summary>
        public static TraceService Current { get; } = new TraceService();

        #endregion

        #region ITraceService Members
        public void CheckReady()
        {

        }
        public void WriteInformation(string message)
        {
        }

        public void WriteWarning(string message)
        {
        }

        public void WriteError(string message)
        {
        }
        #endregion // ITraceService Members
    }
}
