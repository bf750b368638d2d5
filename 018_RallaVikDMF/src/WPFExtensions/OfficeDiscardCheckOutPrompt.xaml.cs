/*
 * Asks whether to discard a file's check-out using a three-button dialog, and can discard the
 * check-out through the local service. PromptToDiscardCheckOut skips the dialog and returns No
 * when the old and new names are equal after URL-decoding and ignoring case. Otherwise it shows
 * the dialog modally with the old file name and returns the Result chosen by the user. Each button
 * sets the Forms DialogResult in Result (Yes, No or Cancel) as well as the window's DialogResult.
 * DiscardCheckOut resolves the web URL of the file and asks the service to discard its check-out
 * there.
 */
using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.IO;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using Application = System.Windows.Application;
using Button = System.Windows.Controls.Button;
using DialogResult = System.Windows.Forms.DialogResult;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for OfficeDiscardCheckOutPrompt.xaml
    /// </summary>
    public partial class OfficeDiscardCheckOutPrompt : OfficeDialog
    {
        public string MessageBlock { get; }
        public DialogResult Result { get; set; }
        /// <summary>
        /// These labels are localized once per instance and exposed as properties for the view to
        /// show on its buttons.
        /// </summary>
        public string DiscardCheckOutBtnText { get; } = DMFLanguageCentre._DiscardCheckOut();
        public string KeepCheckOutBtnText { get; } = DMFLanguageCentre._KeepCheckOut();
        public string CancelBtnText { get; } = DMFLanguageCentre.P81_Cancel();

        public OfficeDiscardCheckOutPrompt(string message)
        {
            this.MessageBlock = message;
            InitializeComponent();
            WindowHelper.InitializePlacement(this);
            // Result stays None if the dialog is closed without any of the three buttons.
            Result = System.Windows.Forms.DialogResult.None;
        }

        private void Button_Click_DiscardCheckOut(object sender, RoutedEventArgs e)
        {
            this.Result = System.Windows.Forms.DialogResult.Yes;
            // Result carries the three-way answer that the nullable bool DialogResult cannot
            // express on its own.
            DialogResult = true;
        }
        private void Button_Click_KeepCheckOut(object sender, RoutedEventArgs e)
        {
            this.Result = System.Windows.Forms.DialogResult.No;
            DialogResult = false;
        }
        private void Button_Click_Cancel(object sender, RoutedEventArgs e)
        {
            this.Result = System.Windows.Forms.DialogResult.Cancel;
            DialogResult = null;

        }

        /// <summary>
        /// Discards the check-out of a file.
        /// </summary>
        /// <param name="fileUrl">Full File URL.</param>
        /// <returns> True for Successful DiscardCheckOut, False for Failure.</returns>
        public static bool DiscardCheckOut(string fileUrl)
        {
            var discarded = false;
            // The flag is captured by the callback and stays false if the callback does not run or
            // the service reports failure.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel((proxy) =>
            {
                var webUrl = proxy.GetWebUrlFromUrl(fileUrl);
                discarded = proxy.DiscardCheckout(webUrl, fileUrl);
            });
            return discarded;
        }

        public static DialogResult PromptToDiscardCheckOut(string oldFullName, string newFullName)
        {
            var result = System.Windows.Forms.DialogResult.No;
            // For example, "a%20b.docx" and "A B.docx" compare equal, so No is returned without
            // showing the dialog.
            if (string.Equals(HttpUtility.UrlDecode(newFullName), HttpUtility.UrlDecode(oldFullName), StringComparison.OrdinalIgnoreCase)) return result;
            var discardCheckOut = new OfficeDiscardCheckOutPrompt(DMFLanguageCentre._OfficeDiscardCheckOutDialogMsg(Path.GetFileName(oldFullName)));
            discardCheckOut.ShowDialog();
            result = discardCheckOut.Result;
            // The dialog is closed explicitly once ShowDialog returns and its Result has been
            // read.
            discardCheckOut.Close();

            return result;
        }
    }
}
