/*
 * Shows a child dialog that collects a name, description and template for a new document library
 * at a given site. The caller reads IsCancelled afterwards to learn whether the user confirmed.
 * The parameterized constructor first runs the default one, which builds the UI and sets
 * IsCancelled to true. It then stores the server and site, localizes the labels and fills the
 * template list from the service, all before the window loads. On Loaded the site is copied into
 * the address box and the first template is selected. OK trims the name and requires it to be
 * non-empty before clearing IsCancelled and closing.
 */
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using DMFServiceClient = RallaVik.DMF.ServiceProxy.DMFServiceClient;
using RallaVik.DMF.WPFExtensions.Windows;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// CreateLibraryWindow.xaml 的互動邏輯
    /// </summary>
    public partial class CreateLibraryWindow : ChildWindow
    {
        /// <summary>
        /// Passed to every DMFServiceClient created here, together with the server string.
        /// </summary>
        private readonly Server _server;

        #region PROPERTIES
        public string ServerAsString { get; }
        public string Site { get; }

        /// <summary>
        /// Starts as true from the default constructor, so a window closed without a valid OK reads
        /// as cancelled; only buttonOK_Click sets it to false.
        /// </summary>
        public bool IsCancelled { get; set; }
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="CreateLibraryWindow"/> class.
        /// </summary>
        public CreateLibraryWindow()
        {
            // Must run before any named control is touched, and the chained constructor relies on
            // it because `: this()` runs first.
            this.InitializeComponent();
            WindowHelper.InitializePlacement(this);
            IsCancelled = true;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CreateLibraryWindow"/> class.
        /// </summary>
        /// <param name="serverAsString">The server as string.</param>
        /// <param name="site">The site.</param>
        /// <param name="server">The server.</param>
        public CreateLibraryWindow(string serverAsString, string site, Server server) : this()
        {
            // These three values must be set before LoadListWithTemplates, which reads
            // ServerAsString, Site and _server to build its client.
            this.ServerAsString = serverAsString;
            this.Site = site;
            _server = server;

            DMFLanguageSetup();

            LoadListWithTemplates();

            // Focus and the address text are set on Loaded rather than here, once the window's
            // controls are live.
            this.Loaded += CreateLibraryWindow_Loaded;
        }

        private void CreateLibraryWindow_Loaded(object sender, RoutedEventArgs e)
        {
            this.txtDocLibName.Focus();
            this.txtAddress.Text = this.Site;

            // The list can be empty if the template load failed, so the selection is guarded.
            if (this.lstTemplates != null && this.lstTemplates.Items.Count > 0)
            {
                this.lstTemplates.SelectedIndex = 0;
            }
        }

        #region private helper methods
        /// <summary>
        /// Set Dynamic language
        /// </summary>
        private void DMFLanguageSetup()
        {
            Cancel.Content = DMFLanguageCentre.P81_Cancel();

            this.buttonOK.Content = DMFLanguageCentre.P80_OKAccept();
            this.labelTemplate.Content = DMFLanguageCentre.P83_Template() + ":";
            this.labelDescription.Content = DMFLanguageCentre.P57_Description() + ":";
            this.labelName.Content = DMFLanguageCentre.P100_Name() + ":";
            this.labelCreateNewDocLib.Content = DMFLanguageCentre.P99_CreateNewDocumentLibraryAt();
            this.chkAddToQuickLaunch.Content = DMFLanguageCentre._DisplayQuickLaunch();
        }

        private void LoadListWithTemplates()
        {
            try
            {
                DMFServiceClient client = new DMFServiceClient(this.ServerAsString, _server);
                // The template request is made before the list is cleared, so if it throws, the
                // list keeps its earlier contents.
                XmlNode docLibTemplateXML = client.GetValidDocLibTemplates(this.Site);
                this.lstTemplates.Items.Clear();
                // Each child node's InnerText becomes one list entry, so a reply with three child
                // nodes yields three template names in document order.
                foreach (XmlNode xn in docLibTemplateXML.ChildNodes)
                {
                    this.lstTemplates.Items.Add(xn.InnerText);
                }

                if(lstTemplates.Items.Count > 0)
                {
                    this.lstTemplates.SelectedIndex = 0;
                }
            }
            catch (Exception e)
            {
                // Errors are logged and swallowed, so the window still opens with whatever entries
                // were added before the failure.
                Trace.WriteError("LoadListWithTemplates" + Environment.NewLine + Convert.ToString(e.Data) + Environment.NewLine + e.Message);
            }
        }
        /// <summary>
        /// Gets the valid doc lib templates for site.
        /// </summary>
        /// <param name="sServerName">Name of the s server.</param>
        /// <param name="sSiteAddress">The s site address.</param>
        /// <returns></returns>
        public XmlNode GetValidDocLibTemplatesForSite(ref string sServerName, ref string sSiteAddress)
        {
            // The ref parameters are only read; their values are never changed here.
            DMFServiceClient client = new DMFServiceClient(sServerName, _server);
            return client.GetValidDocLibTemplates(sSiteAddress);

        }
        /// <summary>
        /// Selects the content of the TextBox when it gets focus.
        /// </summary>
        /// <param name="sender">The object that raises the event.</param>
        /// <param name="e">Event data.</param>
        private void selectAllOnKeyboardFocus(object sender, EventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }
        #endregion

        private void buttonOK_Click(object sender, RoutedEventArgs e)
        {
            // The trimmed value is written back so callers reading the text box see the cleaned
            // name, and a name of only spaces counts as empty.
            txtDocLibName.Text = txtDocLibName.Text.Trim();
            if (string.IsNullOrEmpty(txtDocLibName.Text))
            {
                DMFMessageBox.ShowInformation(DMFLanguageCentre.P60_PleaseEnterAValueForTheMandatoryField(DMFLanguageCentre.P100_Name()));
                txtDocLibName.Focus();
                return;
            }
            IsCancelled = false;

            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // This only marks the dialog as cancelled and does not close the window itself.
            IsCancelled = true;
        }
    }
}
