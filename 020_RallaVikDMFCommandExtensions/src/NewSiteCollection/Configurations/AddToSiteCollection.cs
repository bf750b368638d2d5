using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
{
    /// <summary>
    /// Request telling the provisioning client which option of which package to apply to a site
    /// URL. Repair keeps its default of false unless it is set.
    /// </summary>
    public class AddToSiteCollection : ISpAddToSiteCollection
    {
        /// <summary>
        /// The <c>OptionKey</c> of the provisioning option.
        /// </summary>
        public string OptionKey { get; set; }

        /// <summary>
        /// The <c>PackageKey</c> of the provisioning declaration.
        /// </summary>
        public string PackageKey { get; set; }

        /// <summary>
        /// The <c>Url</c> of the site to add to the site collection.
        /// </summary>
        public string Url { get; set; }

        /// <summary>
        /// Whether or not to repair the site.
        /// </summary>
        public bool Repair { get; set; }
    }
}
