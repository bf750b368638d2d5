/*
 * COM-visible settings holding a standalone-mode flag and the locations of the custom XML file,
 * log file, source folder and licence folder.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("E8C4A3B9-6FA6-4EE8-B13A-E86E8C707457")]
    [ComVisible(true)]
    public interface IProvisioningSettings
    {
        bool StandaloneMode { get; set; }

        string CustomXmlFileLocation { get; set; }

        string LogFileLocation { get; set; }

        string SourceFolderPath { get; set; }

        string LicenceFolderPath { get; set; }
    }
}
