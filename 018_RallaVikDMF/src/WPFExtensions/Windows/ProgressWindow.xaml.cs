/*
 * Modal progress dialog whose state is set from outside: callers write ProgressValue,
 * ProgressText, IsIndeterminate and AllowCancel, and poll CancellationPending. If the user tries
 * to close the window, the close is turned into a cancellation request. Only this class's Close()
 * really closes it, because it sets IsCancelled first so that Window_Closing lets the close
 * through.
 */
using System;
using System.Windows;
using System.Windows.Input;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    public partial class ProgressWindow : ChildWindow
    {
        private bool _isIndeterminate;
        private bool _allowCancel;
        private string _progressText;

        public bool CancellationPending { get; private set; }

        private bool IsCancelled { get; set; }

        /// <summary>
        /// Source to cancel any running activity, such as task provided on the UIBackgroundWorker
        /// </summary>
        public System.Threading.CancellationTokenSource CancelTokenSource { get; set; }

        /// <summary>
        /// Bridges the progress bar's double value to an int. Reading uses Convert.ToInt32, which
        /// rounds halves to even, so 42.5 reads back as 42 and 43.5 as 44.
        /// </summary>
        public int ProgressValue
        {
            get => Convert.ToInt32(Progress.Value);
            set => Progress.Value = Convert.ToDouble(value);
        }

        public bool IsIndeterminate
        {
            get => _isIndeterminate;
            set
            {
                _isIndeterminate = value;
                OnPropertyChanged(nameof(IsIndeterminate));
            }
        }

        public bool AllowCancel
        {
            get => _allowCancel;
            set
            {
                _allowCancel = value;
                OnPropertyChanged(nameof(AllowCancel));
                // CancelButtonVisibility is derived from AllowCancel, so its change notice must be
                // raised here as well.
                OnPropertyChanged(nameof(CancelButtonVisibility));
            }
        }

        public Visibility CancelButtonVisibility => AllowCancel ? Visibility.Visible : Visibility.Collapsed;

        public string CancelButtonText => DMFUtilities.DMFLanguageCentre.P81_Cancel();

        public string ProgressText
        {
            get => _progressText ?? string.Empty;
            set
            {
                _progressText = value ?? string.Empty;
                OnPropertyChanged(nameof(ProgressText));
            }
        }

        public ProgressWindow()
        {
            InitializeComponent();
            WindowHelper.InitializePlacement(this);
            CancellationPending = false;
        }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
            WindowHelper.RemoveIcon(this);
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Declared with new rather than override, so only calls made through a
        /// ProgressWindow-typed reference set IsCancelled. A close started any other way reaches
        /// Window_Closing with the flag still false.
        /// </summary>
        new public void Close()
        {
            IsCancelled = true;
            base.Close();
        }

        private void Cancel()
        {
            CancellationPending = true;
            AllowCancel = false;
            ProgressText = "Cancelling...";


            // CancellationPending and the hidden button are set even when no token source is
            // attached. The token is signalled at most once, and only if it can be cancelled.
            if (CancelTokenSource == null ||
                CancelTokenSource.IsCancellationRequested ||
                CancelTokenSource.Token.CanBeCanceled == false)
            {
                return;
            }

            CancelTokenSource.Cancel();
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            Cancel();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Vetoes every close not started through Close(), such as the title-bar button, and
            // turns it into a cancel request instead.
            e.Cancel = !IsCancelled;

            if (IsCancelled == false)
            {
                Cancel();
            }
        }

    }
}
