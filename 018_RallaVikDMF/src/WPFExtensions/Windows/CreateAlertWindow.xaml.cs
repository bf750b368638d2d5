using System;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions.Windows.Alerting
{
    /// <summary>Creates a SharePoint alert on a library, or on a folder (itemId) of it, through the local service.</summary>
    public partial class CreateAlertWindow : ChildWindow
    {
        private readonly TreeItemVM _location;
        private readonly Guid _listId;
        private readonly string _itemId;

        public CreateAlertWindow(TreeItemVM location, Guid listId, string name, string itemId)
        {
            InitializeComponent();
            _location = location;
            _listId = listId;
            _itemId = itemId;
            Title = name;
            txtTitle.Text = name;
            cboTrigger.ItemsSource = Enum.GetValues(typeof(AlertTrigger));
            cboTrigger.SelectedItem = AlertTrigger.All;
            cboFrequency.ItemsSource = Enum.GetValues(typeof(AlertFrequency));
            cboFrequency.SelectedItem = AlertFrequency.Immediate;
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
        }

        private async void OK_Click(object sender, RoutedEventArgs e)
        {
            var alert = new AlertData
            {
                Title = txtTitle.Text,
                FullItemPath = _location.Path,
                RootServerUrl = _location.WebAppUrl,
                ListId = _listId,
                ItemId = int.TryParse(_itemId, out int itemId) ? itemId : 0,
                ItemType = string.IsNullOrEmpty(_itemId) ? AlertItem.Library : AlertItem.Folder,
                TriggerType = (AlertTrigger)cboTrigger.SelectedItem,
                Frequency = (AlertFrequency)cboFrequency.SelectedItem,
                FilterIndex = AlertFilter.Anything,
                Time = DateTime.Now,
            };
            try
            {
                bool created = false;
                await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy => created = await proxy.CreateAlertAsync(_location.WebUrl, alert));
                if (!created)
                {
                    DMFMessageBox.ShowError();
                    return;
                }
                DialogResult = true;
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                DMFMessageBox.ShowError();
            }
        }
    }
}
