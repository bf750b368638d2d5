/*
 * Hosts a supplied WebViewControl in its grid, maximises itself on first load, and lets the caller
 * take the control back to reuse it elsewhere.
 */
using System.Windows;
using System.Windows.Input;

namespace RallaVik.DMF.FirstRun.UI
{
    /// <summary>
    /// Interaction logic for VideoWindow.xaml
    /// </summary>
    public partial class VideoWindow : Window
    {
        private readonly WebViewControl _webViewControl;

        public VideoWindow(WebViewControl control)
        {
            InitializeComponent();
            _webViewControl = control;

            VideoGrid.Children.Add(_webViewControl);
            this.Loaded += On_Loaded;
        }


        private void On_Loaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribing first means the maximise happens only on the first Loaded event.
            this.Loaded -= On_Loaded;
            WindowState = WindowState.Maximized;
        }

        /// <summary>
        /// Removes the control from the grid so it can get a new parent, since a WPF element has
        /// one logical parent. It returns the control even if it was already removed.
        /// </summary>
        public WebViewControl DetachVideoBrowser()
        {
            if (VideoGrid.Children.Contains(_webViewControl))
                VideoGrid.Children.Remove(_webViewControl);
            return _webViewControl;
        }

        private void OnCloseExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            this.Close();
        }
    }
}
