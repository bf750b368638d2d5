using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>Lets the user tick the attachments of a mail to save; GetSelected is empty when the dialog is cancelled.</summary>
    public partial class SaveAttachmentsDialog : ChildWindow
    {
        private readonly ObservableCollection<SaveAttachmentFileVM> _attachments = new ObservableCollection<SaveAttachmentFileVM>();
        private bool _accepted;

        public SaveAttachmentsDialog()
        {
            InitializeComponent();
            Title = DMFLanguageCentre.P121_SharePointSaveAttachments();
            lblPrompt.Text = DMFLanguageCentre.P92_PleaseSelectTheAttachmentsYouWantToSave();
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            lstAttachments.ItemsSource = _attachments;
        }

        public void Add(int attachmentIndex, string originalFilename) => _attachments.Add(new SaveAttachmentFileVM(attachmentIndex, originalFilename));

        public IEnumerable<SaveAttachmentFileVM> GetSelected() => _accepted ? _attachments.Where(a => a.IsSelected).ToList() : new List<SaveAttachmentFileVM>();

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            _accepted = true;
            DialogResult = true;
        }
    }
}
