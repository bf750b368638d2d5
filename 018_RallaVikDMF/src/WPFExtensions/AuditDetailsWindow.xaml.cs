/*
 * Shows the audit history of one document in a child window. The constructor builds a title from
 * the item URL and loads the audit rows through the DMF service. When no rows come back, it shows
 * a no-data message and hides the grid headers. LoadAuditData fetches the table, rewrites each
 * row's Occurred value from UTC to the site's local time, and stores the site's locale ID in Lcid.
 * Both AuditData and Lcid raise property change notifications for bindings.
 */
using System;
using System.Data;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for AuditDetailsWindow.xaml
    /// </summary>
    public partial class AuditDetailsWindow : ChildWindow
    {

        private readonly string _auditItemUrl;
        private readonly Server _server;
        private DataTable _auditData;
        private int _lcid;

        public AuditDetailsWindow(string auditItemUrl, Server server)
        {
            InitializeComponent();
            WindowHelper.InitializePlacement(this);
           
            _server = server;


            _auditItemUrl = auditItemUrl;
            // Takes the text after the last slash and URL-decodes it, so a URL ending in
            // /My%20Report.docx gives "My Report.docx". With no slash, LastIndexOf gives -1, so
            // the whole string is used.
            string documentName = HttpUtility.UrlDecode(_auditItemUrl.Substring(_auditItemUrl.LastIndexOf("/", StringComparison.Ordinal) + 1));
            Title = documentName + " " + DMFUtilities.DMFLanguageCentre._Audit();
            AuditData = LoadAuditData();
            if (AuditData.Rows.Count == 0)
            {
                NoAuditDataTextBlock.Text = DMFUtilities.DMFLanguageCentre._NoAuditData();
                NoAuditDataTextBlock.Visibility = Visibility.Visible;
                AuditDataGrid.HeadersVisibility = DataGridHeadersVisibility.None;
            }
        }

        public DataTable AuditData
        {
            get
            {
                // Never returns null, so the constructor's Rows.Count check is valid even before
                // any data is set.
                return _auditData ?? new DataTable();
            }
            set
            {
                _auditData = value;
                OnPropertyChanged("AuditData");
            }
        }

        public int Lcid
        {
            get
            {
                return _lcid;
            }
            set
            {
                _lcid = value;
                OnPropertyChanged("Lcid");
            }
        }

        private DataTable LoadAuditData()
        {
            DataTable data = new DataTable();
            try
            {
                var ws = new DMFServiceClient(_auditItemUrl, _server);
                data = ws.GetAuditInfoForSPFile(_auditItemUrl);
                var webUrl = AsyncUtility.RunSync(() => ws.GetWebUrlFromUrl(_auditItemUrl));
                foreach (DataRow row in data.Rows)
                {
                    // Each Occurred value is converted from UTC one row at a time through the
                    // local service, using the web URL resolved above.
                    var newOccurred = new DateTime();
                    var date = (DateTime) row["Occurred"];
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    {
                        newOccurred = proxy.UtcToLocalTime(_server, webUrl, date);
                    });
                    row["Occurred"] = newOccurred;

                }
                var ml = SiteCache.Default.GetSite(new Uri(webUrl), _server);
                Lcid = ml.LocaleID;
            }
            catch
            {
                //Crude but if the audit webservice isn't available we just carry on
            }

            // After a failure, data holds whatever was obtained before it: an empty table if the
            // audit call failed, or rows with only some times converted.
            return data;
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }

}
