using System.IO;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;

namespace RallaVik.DMF.PnpCore.Helpers
{
    /// <summary>
    /// Reports whether a custom solution's catalogue (Packages.xml) is installed in the custom
    /// configuration folder, and if so which solution it is.
    /// </summary>
    public static class ConfigurationHelper
    {
        public static IConfigurationCheckResult CheckConfiguration(FilePathData customFilePathData, BaseContext context)
        {
            var packagesFile = string.IsNullOrWhiteSpace(customFilePathData?.Packages_FilePath) ? null : new FileInfo(customFilePathData.Packages_FilePath);
            return XmlDataHelper.TryGetSolutionDetails(packagesFile, context, out string solutionDetails)
                ? new ConfigurationCheckResult { Status = ConfigurationStatus.Custom, SolutionDetails = solutionDetails }
                : new ConfigurationCheckResult { Status = ConfigurationStatus.BuiltIn };
        }
    }
}
