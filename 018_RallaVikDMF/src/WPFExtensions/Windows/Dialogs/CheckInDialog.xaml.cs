using System.Windows;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>Asks for the version kind and comment of a check-in; Result.checkInType is -1 when cancelled.</summary>
    public partial class CheckInDialog : ChildWindow
    {
        public CheckInDialog(string fileName)
        {
            InitializeComponent();
            Title = fileName;
            lblFileName.Text = fileName;
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
        }

        public CheckInDialogResult Result { get; } = new CheckInDialogResult { checkInType = (CheckInDialogResult.CheckInTypeEnum)(-1) };

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            Result.checkInType = rbMinor.IsChecked == true ? CheckInDialogResult.CheckInTypeEnum.MinorType
                : rbOverwrite.IsChecked == true ? CheckInDialogResult.CheckInTypeEnum.OverwriteType
                : CheckInDialogResult.CheckInTypeEnum.MajorType;
            Result.Comment = txtComment.Text;
            DialogResult = true;
        }
    }
}
