using System.Drawing;
using System.Globalization;
using System.Resources;

namespace RallaVik.DMF.WPFExtensions.Properties
{
    /// <summary>
    /// The assembly's resources: strings from Resources.resx, the application icons embedded beside it.
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager s_resourceManager;

        internal static ResourceManager ResourceManager =>
            s_resourceManager ??= new ResourceManager("RallaVik.DMF.WPFExtensions.Properties.Resources", typeof(Resources).Assembly);

        internal static CultureInfo Culture { get; set; }

        internal static Icon DMFLogo => GetIcon(nameof(DMFLogo));

        internal static Icon LegacyLogo => GetIcon(nameof(LegacyLogo));

        internal static string SearchExportExcelProgressDialogTitle =>
            ResourceManager.GetString(nameof(SearchExportExcelProgressDialogTitle), Culture);

        private static Icon GetIcon(string name)
        {
            using (var stream = typeof(Resources).Assembly.GetManifestResourceStream(
                       "RallaVik.DMF.WPFExtensions.Properties." + name + ".ico"))
            {
                return new Icon(stream);
            }
        }
    }
}
