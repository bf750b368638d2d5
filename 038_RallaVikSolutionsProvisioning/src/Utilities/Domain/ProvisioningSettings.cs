/*
 * Settings holder for standalone mode and the custom XML, log, source and licence locations;
 * nothing here checks or uses the values.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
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
