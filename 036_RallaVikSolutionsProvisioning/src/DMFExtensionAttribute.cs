/*
 * MEF export attribute for extension classes: each marked class is exported under the contract
 * type passed as extends, and because of MetadataAttribute its public properties travel as export
 * metadata.
 */
using System;
using System.ComponentModel.Composition;

namespace RallaVik.Solutions.Provisioning
{
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public class DMFExtensionAttribute : ExportAttribute, DMF.Extensibility.IDMFExtension
    {
        public DMFExtensionAttribute(Type extends, Type uniqueName) : base(extends)
        {
            this.Version = uniqueName.Assembly.GetName().Version.ToString();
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
