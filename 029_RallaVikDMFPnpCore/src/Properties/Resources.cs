namespace RallaVik.DMF.PnpCore.Properties
{
    using System.Globalization;
    using System.Resources;

    /// <summary>
    /// Strongly typed access to the project's resources (Properties/Resources.resx). The product's
    /// public key is not part of the repository: a build without Resources.resx has no key and
    /// every signed file fails verification.
    /// </summary>
    internal class Resources
    {
        private static ResourceManager resourceMan;

        private static CultureInfo resourceCulture;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("RallaVik.DMF.PnpCore.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>
        /// The RSA public key (XML form) that signed master files are verified against.
        /// </summary>
        internal static string dmfprovisioningpublic
        {
            get { return ResourceManager.GetString("dmfprovisioningpublic", resourceCulture); }
        }
    }
}
