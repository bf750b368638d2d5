using System;
using System.ComponentModel.Composition;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// A MEF export that also carries the extension's metadata (the IDMFExtension properties).
    /// </summary>
    [MetadataAttribute]
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public class DMFExtensionAttribute : ExportAttribute, IDMFExtension
    {
        /// <summary>
        /// Exports the class as <paramref name="extends"/>; Version is set by the caller.
        /// </summary>
        public DMFExtensionAttribute(Type extends) : base(extends)
        {
        }

        /// <summary>
        /// Exports the class as <paramref name="extends"/>; Version is taken from the assembly of
        /// <paramref name="uniqueName"/>.
        /// </summary>
        public DMFExtensionAttribute(Type extends, Type uniqueName) : base(extends)
        {
            Version = uniqueName.Assembly.GetName().Version.ToString();
        }

        public string Author { get; set; }

        public string MinSupportedVersion { get; set; }

        public string Name { get; set; }

        public string Version { get; set; }

        public bool RequiresLicence { get; set; }

        public string[] ConfigurationFiles { get; set; }

        public bool ExcludesEvaluationLicence { get; set; }
    }
}
