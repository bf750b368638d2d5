using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// Result of checking a solution's configuration, exposed to COM under a fixed Guid.
    /// </summary>
    [ComVisible(true)]
    [Guid("8006A712-396E-42B0-992E-A975BBE2982F")]
    public interface IConfigurationCheckResult
    {
        /// <summary>
        /// The Status of the Solution Configuration.
        /// </summary>
        ConfigurationStatus Status { get; set; }

        /// <summary>
        /// Free-text details of the checked solution, alongside Status.
        /// </summary>
        string SolutionDetails { get; set; }
    }
}
