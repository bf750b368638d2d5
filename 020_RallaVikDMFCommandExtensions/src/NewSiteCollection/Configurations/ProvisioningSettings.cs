/*
 * Plain settings object behind IProvisioningSettings, carrying a standalone-mode flag and four
 * file or folder paths as freely settable properties, with no logic or validation.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
{
    public class ProvisioningSettings : IProvisioningSettings
    {
        public bool StandaloneMode { get; set; }
        public string CustomXmlFileLocation { get; set; }
        public string LogFileLocation { get; set; }
        public string SourceFolderPath { get; set; }
        public string LicenceFolderPath { get; set; }
    }
}
