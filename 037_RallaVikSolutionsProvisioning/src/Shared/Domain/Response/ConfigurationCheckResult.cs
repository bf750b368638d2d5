/*
 * Concrete IConfigurationCheckResult; its SolutionDetails is nullable here and stays null until it
 * is set.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Response { 
    public class ConfigurationCheckResult : IConfigurationCheckResult {
        public ConfigurationStatus Status { get; set; }
        public string? SolutionDetails { get; set; }
    }
}
