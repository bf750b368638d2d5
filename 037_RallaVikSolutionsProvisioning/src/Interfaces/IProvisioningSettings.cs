/*
 * COM-visible settings: a standalone-mode switch, a custom XML file location, a log file location,
 * and the source and licence folder paths.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("E8C4A3B9-6FA6-4EE8-B13A-E86E8C707457")]
    public interface IProvisioningSettings
    {
        bool StandaloneMode { get; set; }

        string CustomXmlFileLocation { get; set; }

        string LogFileLocation { get; set; }

        string SourceFolderPath { get; set; }

        string LicenceFolderPath { get; set; }
    }
}
