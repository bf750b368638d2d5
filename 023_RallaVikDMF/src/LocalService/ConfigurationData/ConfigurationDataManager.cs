using System.Threading.Tasks;

namespace RallaVik.DMF.LocalService.ConfigurationData
{
    /// <summary>The configuration files copied from the central configuration location (ConfigurationData).</summary>
    internal static class ConfigurationDataManager
    {
        internal static Task RefreshAsync() => new ConfigurationData().RefreshAsync();

        internal static Task DeleteAndRefreshAllFilesAndDirectoriesAsync() => new ConfigurationData().DeleteAndRefreshAsync();
    }
}
