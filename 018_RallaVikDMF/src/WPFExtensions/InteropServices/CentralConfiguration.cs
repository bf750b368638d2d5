/*
 * Exposes the central configuration location and a refresh operation as a remoting object, passing
 * all the work on to ConfigurationUtility.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Office;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;

namespace RallaVik.DMF.WPFExtensions.InteropServices
{
    public class CentralConfiguration : MarshalByRefObject, ICentralConfiguration
    {
        /// <summary>
        /// A null lease means this remoting object never expires.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public string Location
        {
            get
            {
                return ConfigurationUtility.GetCentralConfigurationLocation();
            }
            set
            {
                ConfigurationUtility.UpdateCentralConfigurationLocation(value);
            }
        }

        /// <summary>
        /// Errors are caught and traced here because this method is async void and its caller
        /// cannot await it; tcs is passed on to TaskUtility.RunAsync.
        /// </summary>
        public async void RefreshData(IRemoteTaskCompletionSource tcs = null)
        {
            try
            {
                await TaskUtility.RunAsync(async () =>
                {
                    await ConfigurationUtility.RefreshConfigurationDataAsync();

                }, tcs);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }

        }
    }
}
