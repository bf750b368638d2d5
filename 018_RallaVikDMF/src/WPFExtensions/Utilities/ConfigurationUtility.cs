using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// The central configuration location (a user option) and the refresh of the configuration data
    /// the local service holds from it.
    /// </summary>
    public static class ConfigurationUtility
    {
        public static string GetCentralConfigurationLocation() =>
            DMFSettings.Current?.CentralConfigurationLocation.Value ?? string.Empty;

        /// <summary>Stores the location in the user options and saves them through the registry service.</summary>
        public static void UpdateCentralConfigurationLocation(string location)
        {
            DMFSettings.Current.CentralConfigurationLocation.Value = location;
            ServiceClient.RegistryServiceNoCallBack.RunOnChannel(service => service.SaveUserOptions(DMFSettings.Current));
        }

        public static Task RefreshConfigurationDataAsync() =>
            ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => await proxy.RefreshConfigurationDataAsync());
    }
}
