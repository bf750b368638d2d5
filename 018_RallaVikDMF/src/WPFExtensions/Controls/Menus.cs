using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    /// <summary>
    /// A menu item whose icon can be given as an image URI (see DpiAwareImage, also for
    /// "WindowsFileIcon:" URIs).
    /// </summary>
    public class mvMenuItem : Fluent.MenuItem
    {
        public static readonly DependencyProperty IconUriProperty = DependencyProperty.Register(
            nameof(IconUri), typeof(string), typeof(mvMenuItem),
            new PropertyMetadata(null, (d, e) => ((mvMenuItem)d).Icon = e.NewValue is string uri
                ? new DpiAwareImage { ImageUri = uri, Width = 16, Height = 16 }
                : null));

        public string IconUri
        {
            get => (string)GetValue(IconUriProperty);
            set => SetValue(IconUriProperty, value);
        }
    }

    /// <summary>
    /// The context menu of the tree and the file list. Commands that open windows wait until every
    /// such menu has closed, so the window does not lose focus to the closing menu.
    /// </summary>
    public class OperationContextMenu : ContextMenu
    {
        private static int s_openMenus;

        protected override void OnOpened(RoutedEventArgs e)
        {
            s_openMenus++;
            base.OnOpened(e);
        }

        protected override void OnClosed(RoutedEventArgs e)
        {
            if (s_openMenus > 0) s_openMenus--;
            base.OnClosed(e);
        }

        /// <summary>Returns on the UI thread once no operation menu is open and the closing has been rendered.</summary>
        public static async Task WaitForMenusToCloseAsync()
        {
            var dispatcher = Application.Current?.Dispatcher;
            if (dispatcher == null) return;
            do
            {
                await dispatcher.InvokeAsync(() => { }, DispatcherPriority.ContextIdle);
            }
            while (s_openMenus > 0);
        }

        /// <summary>Closes the menu and drops its items and bindings when its owner (the tree) is disposed.</summary>
        public void Dispose()
        {
            IsOpen = false;
            Items.Clear();
            CommandBindings.Clear();
        }
    }
}
