using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Describes a plug-in; DMFExtensionAttribute implements it, so these values travel as MEF
    /// export metadata.
    /// </summary>
    [ComVisible(true)]
    [Guid("51698978-5CB7-46DE-9DCE-3183E307C0A6")]
    public interface IDMFExtension
    {
        string Author { get; }

        string Name { get; }

        string MinSupportedVersion { get; }

        string Version { get; }

        bool RequiresLicence { get; }

        string[] ConfigurationFiles { get; }

        bool ExcludesEvaluationLicence { get; }
    }
}
