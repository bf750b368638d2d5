using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.WebServices.DMF.DMF;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>
    /// Puts a file on, or takes it off, the site's holds: every available hold is listed, ticked when the file is on it.
    /// HasChanges tells whether any hold changed.
    /// </summary>
    public partial class HoldItemWindow : ChildWindow
    {
        private readonly string _filePath;
        private readonly DMFServiceClient _client;
        private readonly List<HoldChoice> _holds;

        public HoldItemWindow(string filePath, string serverUrl, Server dmfServicesUrl)
        {
            InitializeComponent();
            _filePath = filePath;
            _client = new DMFServiceClient(serverUrl, dmfServicesUrl);
            Title = lblFile.Text = filePath;
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            var current = _client.GetHoldsForFile(filePath) ?? new List<HoldItem>();
            _holds = (_client.GetAvailableHolds(serverUrl) ?? new List<HoldItem>())
                .Select(h => new HoldChoice(h, current.Any(c => c.ID == h.ID && c.ListURL == h.ListURL))).ToList();
            lstHolds.ItemsSource = _holds;
        }

        public bool HasChanges { get; private set; }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            foreach (var hold in _holds.Where(h => h.OnHold != h.WasOnHold))
            {
                string result = hold.OnHold
                    ? _client.PutFileOnHold(_filePath, txtComment.Text, hold.Hold.ID, hold.Hold.ListURL)
                    : _client.TakeFileOffHold(_filePath, txtComment.Text, hold.Hold.ID, hold.Hold.ListURL);
                Trace.WriteInformation($"Hold '{hold.Hold.Title}' for {_filePath}: {result}");
                HasChanges = true;
            }
            DialogResult = true;
        }

        public class HoldChoice
        {
            public HoldChoice(HoldItem hold, bool onHold)
            {
                Hold = hold;
                WasOnHold = OnHold = onHold;
            }

            public HoldItem Hold { get; }
            public bool WasOnHold { get; }
            public bool OnHold { get; set; }
        }
    }
}
