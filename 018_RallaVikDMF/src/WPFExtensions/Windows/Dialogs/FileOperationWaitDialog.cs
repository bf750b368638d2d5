using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.FileOperations;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>
    /// "Please wait" while an operation prepares its files (e.g. the email uploader collecting its items). Show opens one
    /// and keeps it in WaitWindow; its Dialog's button 0 closes it.
    /// </summary>
    public class FileOperationWaitDialog
    {
        public static FileOperationWaitDialog WaitWindow { get; private set; }

        public WaitDialog Dialog { get; set; }

        public static void Show(IOperation operation)
        {
            var dialog = new WaitDialog(operation.OperationType ?? operation.OperationVerb, operation.DestinationTitle ?? operation.DestinationPath);
            WaitWindow = new FileOperationWaitDialog { Dialog = dialog };
            dialog.Show();
        }

        public class WaitDialog : ChildWindow
        {
            public WaitDialog(string title, string text)
            {
                Title = title;
                SizeToContent = SizeToContent.WidthAndHeight;
                ResizeMode = ResizeMode.NoResize;
                WindowStartupLocation = WindowStartupLocation.CenterScreen;
                var close = new Button { Content = DMFUtilities.DMFLanguageCentre.P80_OKAccept(), MinWidth = 75, Margin = new Thickness(4), HorizontalAlignment = HorizontalAlignment.Right };
                close.Click += (s, e) => Close();
                Content = new StackPanel { Margin = new Thickness(10), Children = { new TextBlock { Text = text, Margin = new Thickness(0, 0, 0, 8) }, new ProgressBar { IsIndeterminate = true, Height = 16, Width = 300 }, close } };
            }

            /// <summary>Presses the dialog's button of that index; the only one (0) closes it.</summary>
            public void ClickCustomButton(int index) => Dispatcher.Invoke(Close);
        }
    }
}
