using System;
using System.Collections;
using System.Globalization;
using System.Threading.Tasks;
using System.Windows.Forms;
using Microsoft.Office.Interop.PowerPoint;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF.EDLS;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// The rest of DmfPowerPointPresentation: the wrapper of one open presentation that the PowerPoint manager
    /// saves to SharePoint.
    /// </summary>
    internal partial class DmfPowerPointPresentation
    {
        /// <summary>Wraps the presentation on its own, outside any tracked file collection.</summary>
        public DmfPowerPointPresentation(Presentation file)
            : base(file, null)
        {
        }

        public Hashtable DefaultProperties { get; set; }

        public bool HideDefaultProperties { get; set; }

        public ImvSpList CurrentList { get; set; }

        public PrincipalPermissionCollection EDLSPermissions { get; set; }

        internal Task<DialogResult> SaveAsAndCheckoutAsync(ISPLocation location, MetadataProviders providers, string originalPath, int format,
            bool suppressProfiling, Server server, string webUrl, CultureInfo cultureInfo, Action<bool> saveCompleteAction)
        {
            return OfficeFileSaveAs.SaveAsAndCheckoutAsync(this, location, providers, originalPath, format, suppressProfiling, server, webUrl, cultureInfo, saveCompleteAction);
        }
    }
}
