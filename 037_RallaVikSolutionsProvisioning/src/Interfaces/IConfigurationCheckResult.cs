/*
 * Contract for a configuration check's outcome: a BuiltIn or Custom status plus free-text solution
 * details.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces {
    [Guid("8006A712-396E-42B0-992E-A975BBE2982F")]
    public interface IConfigurationCheckResult {
        ConfigurationStatus Status { get; set; }
        string  SolutionDetails { get; set; }
    }
}
